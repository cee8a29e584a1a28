' Ribbon command handlers and helpers for the main form. Save As branches on the page shown in the
' main navigation frame. A master job is written as a text file of job names. Email or scheduler
' connection settings go through the profile helpers. Views and VoVs are saved through CustomView
' after a file dialog, which also updates the shared GlobalVars file name, change flag and form
' title. The chart helpers rebuild ChartControl1's data as a new DataSet with tables named Details
' and Summary, built from the result and summary grids; the clearing helpers empty the three
' result grids, and the remaining handlers forward to skin, size and filter routines.
Option Compare Text
Option Explicit On
Option Infer Off

Imports Newtonsoft.Json
Imports System.IO
Imports Microsoft.Identity.Client
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Editors for the Graph tenant, client and secret; Save As reads their Text when the email
    ''' profile is saved.
    ''' </summary>
    Private txtGraphTenantId, txtGraphClientId, txtGraphClientSecret As DevExpress.XtraEditors.TextEdit

    ''' <summary>
    ''' Path of the last VoV saved from the View of Views page, used to prefill the VoV save dialog
    ''' the next time.
    ''' </summary>
    Private SelectedVoV As String

    Private Sub ISaveAs_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles iSaveAs.ItemClick
        'Specific form save options
        If NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            sfdMasterJob.Filter = GlobalVars.ApplicationName & "Master Jobs (*.vdmmj)|*.vdmmj"
            sfdMasterJob.InitialDirectory = GlobalVars.VDMSettings.AutoSchedulerDirectory
            sfdMasterJob.FileName = GlobalVars.SelectedMasterJob
            Dim Result As DialogResult = sfdMasterJob.ShowDialog
            ' The global takes the dialog's FileName before the result is checked, so it is
            ' updated even when the dialog is cancelled.
            GlobalVars.SelectedMasterJob = sfdMasterJob.FileName
            If Result <> DialogResult.Cancel Then
                If GlobalVars.SelectedMasterJob <> "" Then
                    'Save the master job
                    Dim SaveJob As String = ""
                    ' Every job name gets the "!!MasterJobs!!" prefix and every line but the last
                    ' ends in a line break; for two names the text is "!!MasterJobs!!A", newline,
                    ' "!!MasterJobs!!B".
                    For k As Integer = 0 To lstJobNames.Items.Count - 1
                        If k = lstJobNames.Items.Count - 1 Then
                            SaveJob = SaveJob & "!!MasterJobs!!" & lstJobNames.Items(k).ToString
                        Else
                            SaveJob = SaveJob & "!!MasterJobs!!" & lstJobNames.Items(k).ToString & vbNewLine
                        End If
                    Next
                    Try
                        ' The search button is enabled and the edited flag is cleared only after
                        ' the write and Close have both succeeded; any failure is logged with code
                        ' 3107 and shown instead.
                        Dim sw As New System.IO.StreamWriter(sfdMasterJob.FileName)
                        sw.WriteLine(SaveJob)
                        sw.Close()
                        btnSearch.Enabled = True
                        GlobalVars.MasterJobEdited = False
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating Master Job. " & ex.Message, False, "SaveAs", "Error", 3107, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        XtraMessageBox.Show("Error creating Master Job", "Error")
                    End Try

                Else
                    XtraMessageBox.Show("Please complete all required fields.", "Missing Information")
                End If
            Else
                Exit Sub
            End If
            Exit Sub
        ElseIf NavigationFrameMain.SelectedPage Is NavPageProfiles Then
            If NavFrameProfiles.SelectedPage Is NavPageEmail Then
                ' A failed validation returns before any value is passed to the profile helpers,
                ' so nothing is written.
                If ValidateEmailProfileEditor() = False Then
                    Return
                End If
                'Encode All Profile Values
                PasswordEncodingProfiles(txtProfileMailServerPassword.Text, "NorvaVel", "MailServerPassword")
                PasswordEncodingProfiles(txtProfileMailServerPort.Text, "NorvaVel", "MailServerPort")
                PasswordEncodingProfiles(txtProfileMailServerUserName.Text, "NorvaVel", "MailServerUsername")
                PasswordEncodingProfiles(txtProfileMailServer.Text, "NorvaVel", "MailServer")
                'Encode a list of email recipients
                PasswordEncodingProfiles(GetEmailProfileRecipientsValue(), "NorvaVel", "MailRecipient")
                PasswordEncodingProfiles(txtProfileFrom.Text, "NorvaVel", "MailFrom")
                ' CStr of a Boolean gives "True" or "False", and the transport is stored by its
                ' ToString name.
                PasswordEncodingProfiles(CStr(chkEmailProfileSSL.Checked), "NorvaVel", "MailSSL")
                PasswordEncodingProfiles(SelectedEmailTransport().ToString(), "NorvaVel", "EmailTransport")
                PasswordEncodingProfiles(txtGraphTenantId.Text, "NorvaVel", "GraphTenantId")
                PasswordEncodingProfiles(txtGraphClientId.Text, "NorvaVel", "GraphClientId")
                PasswordEncodingProfiles(txtGraphClientSecret.Text, "NorvaVel", "GraphClientSecret")

                WriteProfile("Email")
            ElseIf NavFrameProfiles.SelectedPage Is NavPageSchedulerConnection Then
                Dim SchedulerModel As New SchedulerModel
                ' SetCon must be called before SaveCon so that the saved connection holds the
                ' values from the scheduler editors.
                SchedulerModel.SetCon(txtServerSQLScheduler.Text, txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                SchedulerModel.SaveCon("")
            End If
            Exit Sub
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            ' With VoVChecked False, Save As on this page does nothing.
            If VoVChecked = True Then
                sfdVoV.Filter = "VoV Queries (*.vdmv)|*.vdmv"
                sfdVoV.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
                sfdVoV.FileName = SelectedVoV

                ' Cancelling leaves the builder, grids and globals untouched.
                If sfdVoV.ShowDialog = DialogResult.Cancel Then Exit Sub
                ' The builder's ViewName is set to the chosen path before the grids are cleared
                ' and SaveVoVQuery is called.
                GlobalVars.CurrentVoVBuilder.ViewName = sfdVoV.FileName
                ClearDvgs()
                CustomView.SaveVoVQuery(GlobalVars.CurrentVoVBuilder, True, False)

                ' The job name and CQVFileName take the file name without folder or extension, and
                ' that shorter name is used for the form title.
                GlobalVars.VoVJobName = Path.GetFileNameWithoutExtension(sfdVoV.FileName)
                GlobalVars.CQVFileName = GlobalVars.VoVJobName
                Text = GetFormText(GlobalVars.CQVFileName)
                GlobalVars.ViewChangesMade = False
                SelectedVoV = sfdVoV.FileName

            End If
        Else
            ' RunInfo is captured before the dialog, and its Version is stamped after a successful
            ' save.
            Dim RunInfo As ViewInfo = GlobalVars.RunInfo.ReturnView()
            ' Names ending in VDME or VDMVE stop here before any dialog is shown.
            If GlobalVars.CQVFileName.ToUpper.EndsWith("VDME") = True Or GlobalVars.CQVFileName.ToUpper.EndsWith("VDMVE") = True Then
                XtraMessageBox.Show("Cannot save an encrypted view.")
                Exit Sub
            End If

            SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm;*.vdmv"
            SaveFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
            ' The name from before the dialog is kept.
            GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
            SaveFileDialog1.FileName = GlobalVars.CQVFileName
            If RunInfo.ViewName <> "" Then
                ' The extension of the current view picks the default extension; for a .vdmv view
                ' the filter also lists VoVs first and views second.
                Select Case Path.GetExtension(RunInfo.ViewName).ToUpper
                    Case ".VDM"
                        SaveFileDialog1.DefaultExt = ".vdm"
                    Case ".VDMV"
                        SaveFileDialog1.DefaultExt = ".vdmv"
                        SaveFileDialog1.Filter = GlobalVars.ApplicationName & " VoVs (*.vdmv)|*.vdmv|" & GlobalVars.ApplicationName & " Views (*.vdm)|*.vdm"
                End Select
                SaveFileDialog1.FileName = RunInfo.ViewName
                GlobalVars.LastCQVFileName = RunInfo.ViewName
            End If
            Dim Result As DialogResult = SaveFileDialog1.ShowDialog
            ' As with master jobs, CQVFileName is assigned from the dialog before the result is
            ' checked.
            GlobalVars.CQVFileName = SaveFileDialog1.FileName
            If Result <> DialogResult.Cancel Then
                ' A name ending in .vdm is always saved as a view, one ending in .vdmv as a VoV.
                If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                    GlobalVars.RunInfo.View.ViewName = GlobalVars.CQVFileName
                    CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                    GlobalVars.RunInfo.VoV.ViewName = GlobalVars.CQVFileName
                    CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                End If
                ' A chosen name with any other extension skips both saves, yet Version, the change
                ' flag and the title are still updated.
                RunInfo.Version = New Version(GlobalVars.AppVersion().ToString())
                GlobalVars.ViewChangesMade = False
                Text = GetFormText(GlobalVars.CQVFileName)
            End If
        End If
    End Sub

    Private Sub SkinRibbonGalleryBarItem1_GalleryItemClick(sender As Object, e As DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs)
        ' The gallery item's caption is used directly as the skin name.
        DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName = e.Item.Caption
        RefreshLinkingTableThemeAfterThemeChange()
        ' Options are written after the skin and linking-table theme have changed, so they are
        ' written with the new skin in place.
        UpdateOptionsFile.WriteOptions()
    End Sub

    ''' <summary>
    ''' Gives the chart a Details table with the result grid's columns but no rows, and a Summary
    ''' table that holds the summary grid's data.
    ''' </summary>
    Private Sub CloneDataSourcesForChart(Optional ByVal RemoveSummaryFunctions As Boolean = False)
        Try
            ' A pivot grid bound as the chart source is left as it is.
            If TypeOf ChartControl1.DataSource Is DevExpress.XtraPivotGrid.PivotGridControl Then
                Exit Sub
            End If
            Dim tempds As DataSet = ChartControl1.DataSource
            'Reset chart datasource
            If tempds IsNot Nothing Then
                ' Count is read once when the loop starts, so removing index 0 that many times
                ' empties the old set before the chart is unbound.
                For k As Integer = 0 To tempds.Tables.Count - 1
                    tempds.Tables.RemoveAt(0)
                Next
            End If
            ChartControl1.DataSource = Nothing
            Dim TempDs2 As New DataSet
            Dim Dt As New DataTable, Dt2 As New DataTable
            ' Clone copies only the schema; if building Details throws, the chart gets a set
            ' without a Details table.
            Try
                If TypeOf dvgReportResults.DataSource Is DataView Then
                    Dt = CType(dvgReportResults.DataSource.ToTable, DataTable).Clone
                Else
                    Dt = dvgReportResults.DataSource.clone
                End If
                Dt.TableName = "Details"
                TempDs2.Tables.Add(Dt.Copy)
            Catch ex As Exception

            End Try
            If dvgSummary.DataSource IsNot Nothing Then
                If TypeOf dvgSummary.DataSource Is DataView Then
                    Dt2 = CType(dvgSummary.DataSource, DataView).ToTable
                Else
                    Dt2 = dvgSummary.DataSource
                End If
                Dt2.TableName = "Summary"
                TempDs2.Tables.Add(Dt2.Copy)
            End If

            ' If binding throws, the text between the first pair of double quotes in the message
            ' is passed to ClearChartSeries together with the new set.
            Try
                ChartControl1.DataSource = TempDs2
            Catch ex As Exception
                Dim VerifyError As String() = Split(ex.Message, """")
                ClearChartSeries(TempDs2, VerifyError(1), RemoveSummaryFunctions, False)
            End Try
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error setting chart datasource. " & ex.Message, False, "", "Warning", 3109, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error setting chart datasource.", "Chart Error")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike CloneDataSourcesForChart, this copies the rows of the result grid into Details, and
    ''' it always adds a Summary table, empty when the summary grid has no source.
    ''' </summary>
    Private Sub SetRealDatasourceForChart(Optional ByVal RemoveSummaryFunctions As Boolean = False)
        Try
            If TypeOf ChartControl1.DataSource Is DevExpress.XtraPivotGrid.PivotGridControl Then
                Exit Sub
            End If
            ' The same reset is done as in CloneDataSourcesForChart: pivot sources are kept and
            ' the old set's tables are removed before a new set is bound.
            Dim tempds As DataSet = ChartControl1.DataSource
            'Reset chart datasource
            If tempds IsNot Nothing Then
                For k As Integer = 0 To tempds.Tables.Count - 1
                    tempds.Tables.RemoveAt(0)
                Next
            End If
            ChartControl1.DataSource = Nothing
            Dim TempDs2 As New DataSet
            Dim Dt As New DataTable, Dt2 As New DataTable
            If dvgReportResults.DataSource IsNot Nothing Then
                If TypeOf dvgReportResults.DataSource Is DataView Then
                    Dt = CType(dvgReportResults.DataSource, DataView).ToTable.Copy
                Else
                    Dim TempDT As New DataTable
                    Dt = CType(dvgReportResults.DataSource, DataTable).Copy
                End If
                Dt.TableName = "Details"
                TempDs2.Tables.Add(Dt.Copy)
            End If
            If dvgSummary.DataSource Is Nothing Then
                ' Adding an empty Summary table means the chart's set always contains a table of
                ' that name.
                Dt2.TableName = "Summary"
                TempDs2.Tables.Add(Dt2.Copy)
            Else
                Dim TempDT As New DataTable
                If TypeOf dvgSummary.DataSource Is DataView Then
                    TempDT = CType(dvgSummary.DataSource, DataView).ToTable
                Else
                    TempDT = dvgSummary.DataSource
                End If

                Dt2 = TempDT.Copy
                Dt2.TableName = "Summary"
                TempDs2.Tables.Add(Dt2.Copy)
            End If
            Try
                ChartControl1.DataSource = TempDs2
            Catch ex As Exception
                Dim VerifyError As String() = Split(ex.Message, """")
                ClearChartSeries(TempDs2, VerifyError(1), RemoveSummaryFunctions, False)
            End Try
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error setting chart datasource. " & ex.Message, False, "", "Warning", 3110, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error setting chart datasource.", "Chart Error")
        End Try
    End Sub


    ''' <summary>
    ''' The date is set to the first of its month, moved one month on, then moved back by its Day,
    ''' which is 1; for the 15th of February in a leap year this gives the 1st of March, then the
    ''' 29th of February.
    ''' </summary>
    Public Function GetLastDayOfMonth(dtDate As Date) As Date
        Dim dtTo As Date
        dtTo = New Date(dtDate.Year, dtDate.Month, 1)
        dtTo = dtTo.AddMonths(1)
        dtTo = dtTo.AddDays(-dtTo.Day)
        Return dtTo
    End Function

    ''' <summary>
    ''' Clears the result, summary and totals grids in that order.
    ''' </summary>
    Private Sub ClearDvgs()
        ClearDetailDvg()
        ClearSummaryDvg()
        ClearTotalsDvg()
    End Sub

    Private Sub ClearDetailDvg()
        ' Columns and the active filter are cleared through the main view before the views are
        ' removed from the grid.
        GlobalVars.DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        If GlobalVars.DvgReportResultsColumnView IsNot Nothing Then
            GlobalVars.DvgReportResultsColumnView.Columns.Clear()
            GlobalVars.DvgReportResultsColumnView.ActiveFilter.Clear()
        End If
        dvgReportResults.DataSource = Nothing
        dvgReportResults.ViewCollection.Clear()
        ' The shared reference is set to Nothing so no other code keeps a view that has been
        ' removed from the grid.
        GlobalVars.DvgReportResultsColumnView = Nothing
    End Sub

    Private Sub ClearSummaryDvg()
        GlobalVars.DvgSummaryView = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        If GlobalVars.DvgSummaryView IsNot Nothing Then
            GlobalVars.DvgSummaryView.Columns.Clear()
        End If
        dvgSummary.DataSource = Nothing
        dvgSummary.ViewCollection.Clear()
        GlobalVars.DvgSummaryView = Nothing
    End Sub

    Private Sub ClearTotalsDvg()
        ' This one uses a local view rather than a GlobalVars field.
        Dim DvgSumDetailView As DevExpress.XtraGrid.Views.Base.ColumnView = CType(dvgSumDetail.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        If DvgSumDetailView IsNot Nothing Then
            DvgSumDetailView.Columns.Clear()
        End If
        dvgSumDetail.DataSource = Nothing
        dvgSumDetail.ViewCollection.Clear()
        DvgSumDetailView = Nothing
    End Sub

    Private Sub BtnResetSize_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnResetSize.ItemClick
        ' The base size of 1282 by 773 and the 500 splitter position are multiplied by the scale
        ' factors; with widthscale 1.5 the width is 1923 and the splitter is at 750.
        Width = 1282 * GlobalVars.widthscale
        Height = 773 * GlobalVars.heightscale
        splitContainerTablesFields.SplitterPosition = (500 * GlobalVars.widthscale)
    End Sub

    ''' <summary>
    ''' Each comparison button calls its drag-drop filter routine with no arguments.
    ''' </summary>
    Private Sub BtnFilterEqual_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterEqual.ItemClick
        DragDropFilterEqual()
    End Sub

    Private Sub BtnFilterGreaterThan_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterGreaterThan.ItemClick
        DragDropFilterGreaterThan()
    End Sub

    Private Sub BtnFilterGreaterThanOrEqual_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterGreaterThanOrEqual.ItemClick
        DragDropFilterGreaterThanEqualTo()
    End Sub

    Private Sub BtnFilterLessThan_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterLessThan.ItemClick
        DragDropFilterLessThan()
    End Sub

    Private Sub BtnFilterLessThanOrEqual_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFilterLessThanOrEqual.ItemClick
        DragDropFilterLessThanEqualTo()
    End Sub

    Private Sub BtnFilterNotEqual_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFilterNotEqual.ItemClick
        DragDropFilterNotEqual()
    End Sub

    ''' <summary>
    ''' The handler only ticks chkAdvFiltering.
    ''' </summary>
    Private Sub BtnAdvancedFiltering_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAdvancedFiltering.ItemClick
        chkAdvFiltering.Checked = True
    End Sub

End Class
