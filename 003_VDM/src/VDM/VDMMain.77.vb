' Option Compare Text makes every `=` and `Select Case` string comparison in this file
' case-insensitive. That covers the extension checks, the empty-connection tests and the matching
' of dialog responses against resource strings. The code runs part of the main ribbon form's
' behaviour. It saves the current view with its data, and it guards navigation into the
' view-of-views page by prompting to save or discard the current design and then resetting the
' form. A timer reports how long a search has been running, a grid column can be switched to
' numeric formatting, and a set of buttons writes preset tokens into the filter tree. These
' handlers share form-level state such as SelectedConnection, ReportFiles and the two timing
' fields.
Option Compare Text

Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Name of the results-grid column that btnNumericColumns_ItemClick reformats. It is used as a
    ''' string key into the grid's Columns collection.
    ''' </summary>
    Private ncolumnToAggregateText As String

    ''' <summary>
    ''' tmrSearch_Tick measures elapsed time from startTime on every tick and stores it in
    ''' ms_Elapsed for the status caption.
    ''' </summary>
    Private startTime As DateTime
    Private ms_Elapsed As TimeSpan

    Private Sub cmdSaveWithDataInChart_Click(sender As Object, e As ItemClickEventArgs) Handles iSaveWithData.ItemClick

        ' EndsWith is not affected by Option Compare Text, so both sides are upper-cased
        ' explicitly. Connections ending in .DSN or .CONN only get a message and nothing is saved.
        If Not SelectedConnection.ToUpper().EndsWith(".DSN") And Not SelectedConnection.ToUpper().EndsWith(".CONN") Then

            SaveFileDialog1.Filter = vbVDM & "File (*" & vbvdm & ")|*" & vbvdm & "|Database View Files (*.sql)|*.sql"
            SaveFileDialog1.InitialDirectory = USettings.DefaultViewDirectory
            ' FileNameForSave is set to the current connection before the dialog opens, so it
            ' keeps the pre-dialog name.
            FileNameForSave = SelectedConnection

            SaveFileDialog1.FileName = SelectedConnection

            Dim drResult As DialogResult
            drResult = SaveFileDialog1.ShowDialog

            ' SelectedConnection takes the dialog's file name before the cancel check. This means
            ' it is already overwritten when the handler exits on Cancel.
            SelectedConnection = SaveFileDialog1.FileName

            If drResult = DialogResult.Cancel Then
                Exit Sub
            End If

            ' The usage counter is incremented before the extension is checked, so it counts a
            ' save even when neither branch below matches.
            LicenseUsage.ViewSavedWithData += 1

            If Path.GetExtension(SelectedConnection).ToUpper = ViewFileType Then
                ' SaveWithData is raised only around the SaveView call and lowered straight after,
                ' so other saves run with it False.
                SaveWithData = True
                ViewForms.SaveView(ReportFiles.View)
                SaveWithData = False
            ElseIf Path.GetExtension(SelectedConnection).ToUpper = SchemaFileType Then
                ViewForms.SaveSQLView(ReportFiles.ReturnView, False)
            End If

            ' The title is refreshed from the new file name even when the extension matched
            ' neither save branch.
            Me.Text = GetFormText(SelectedConnection)

        Else
            Dim drResult As DialogResult
            drResult = XtraMessageBox.Show(rm.GetString("str50"))
        End If
    End Sub

    Private Sub NavigationFrameMain_SelectedPageChanging(sender As Object, e As SelectedPageChangingEventArgs) Handles NavigationFrameMain.SelectedPageChanging

        ' ProfilesLeave runs first whenever the profiles page is left, whatever the target page
        ' is.
        If e.OldPage Is NavPageProfiles Then
            ProfilesLeave()
        End If

        If e.Page Is NavPageViewOfViews Then

            ' Coming back from the formulas page only runs FormulasPageLeave, and no prompt or
            ' reset follows.
            If e.OldPage Is NavPageFormulas Then
                FormulasPageLeave()
                Return
            End If

            ' While the FinishedReporting form is visible, a message is shown and the handler
            ' returns. It does not set e.Cancel, so the page change still goes ahead.
            If My.Forms.FinishedReporting.Visible Then
                Dim drResult As DialogResult
                drResult = XtraMessageBox.Show(rm.GetString("str379"))
                Return
            End If

            If OnNoDataRebuildView Then
                Dim oFrm As New VDMYesNoCancel
                If SelectedConnection = "" Then
                    oFrm.LabelControl1.Text = rm.GetString("str130")
                Else
                    oFrm.LabelControl1.Text = rm.GetString("str131") & Path.GetFileName(SelectedConnection) & rm.GetString("str515")
                End If
                oFrm.YesNoType = rm.GetString("str320")
                Dim drResult As DialogResult = oFrm.ShowDialog()

                ' Responses are matched against resource strings. str318 saves via iSave and
                ' resets only if blnCancelSave stays False afterwards. str319 resets without
                ' saving. str323 cancels and restores the old page. Any other response leaves the
                ' navigation untouched.
                Select Case oFrm.Response
                    Case rm.GetString("str318")
                        iSave.PerformClick()
                        If blnCancelSave = False Then

                            'make sure the view design is erased
                            ribbonPageExportNoPreview.Enabled = True
                            ' This reset sequence clears the view-of-views flag, the selected view
                            ' file and the form state, reloads the profile table columns, and
                            ' shows the column areas for the new page.
                            ReportFiles.IsVoV = False
                            SelectedViewFile = ""

                            ResetForm()
                            ViewFormCreated = False

                            ProfilesLoadTable.Clear()
                            AddProfilesLoadTableColumns()

                            lblSelectedPage.Text = rm.GetString("str288")
                            DisplayColumnAreas()

                            ' The three view-of-views buttons are shown only when neither
                            ' ucNavigation nor chmMenus is set.
                            If Not ucNavigation And Not chmMenus Then
                                BtnClearVoVLinks.Visible = True
                                BtnRebuildVoV.Visible = True
                                BtnAddVoVView.Visible = True
                            End If

                            nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                            btnSearch.Enabled = False
                            iSaveAs.Enabled = False
                        End If
                    Case rm.GetString("str319")
                        ribbonPageExportNoPreview.Enabled = True
                        ReportFiles.IsVoV = False
                        SelectedViewFile = ""
                        ResetForm()
                        ViewFormCreated = False
                        AddProfilesLoadTableColumns()
                        lblSelectedPage.Text = rm.GetString("str288")
                        DisplayColumnAreas()
                        If Not ucNavigation And Not chmMenus Then
                            BtnClearVoVLinks.Visible = True
                            BtnRebuildVoV.Visible = True
                            BtnAddVoVView.Visible = True
                        End If
                        nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                        btnSearch.Enabled = False
                        iSaveAs.Enabled = False
                    Case rm.GetString("str323")
                        e.Cancel = True
                        NavigationFrameMain.SelectedPage = e.OldPage
                End Select
                Return
            End If

            ' With a connection open, Yes (str318) resets the design, while No (str319) and Cancel
            ' (str323) both cancel the change and put the old page back.
            If Not SelectedConnection = "" Then
                Dim oFrm As New VDMYesNoCancel
                oFrm.btnYes.Text = rm.GetString("str318")
                oFrm.btnNo.Text = rm.GetString("str319")
                oFrm.LabelControl1.Text = rm.GetString("str321")
                oFrm.YesNoType = rm.GetString("str322")
                Dim drResult As DialogResult = oFrm.ShowDialog()

                Select Case oFrm.Response
                    Case rm.GetString("str318")
                        'make sure the view design is erased
                        ribbonPageExportNoPreview.Enabled = True
                        ReportFiles.IsVoV = False
                        SelectedViewFile = ""

                        ResetForm()
                        ViewFormCreated = False

                        ProfilesLoadTable.Clear()
                        AddProfilesLoadTableColumns()

                        lblSelectedPage.Text = rm.GetString("str288")
                        DisplayColumnAreas()

                        If Not ucNavigation And Not chmMenus Then
                            BtnClearVoVLinks.Visible = True
                            BtnRebuildVoV.Visible = True
                            BtnAddVoVView.Visible = True
                        End If

                        nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                        btnSearch.Enabled = False
                        iSaveAs.Enabled = False


                    Case rm.GetString("str319")
                        e.Cancel = True
                        NavigationFrameMain.SelectedPage = e.OldPage
                    Case rm.GetString("str323")
                        e.Cancel = True
                        NavigationFrameMain.SelectedPage = e.OldPage
                End Select
            Else
                ' With no connection there is nothing to lose, so the form is reset without
                ' asking.
                ribbonPageExportNoPreview.Enabled = True
                ReportFiles.IsVoV = False
                SelectedViewFile = ""
                ResetForm()
                ViewFormCreated = False
                ProfilesLoadTable.Clear()
                AddProfilesLoadTableColumns()
                lblSelectedPage.Text = rm.GetString("str288")
                DisplayColumnAreas()
                If Not ucNavigation And Not chmMenus Then
                    BtnClearVoVLinks.Visible = True
                    BtnRebuildVoV.Visible = True
                    BtnAddVoVView.Visible = True
                End If
                nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                btnSearch.Enabled = False
                iSaveAs.Enabled = False
            End If

            Return
        End If

        ' This is reached only when the target is not the view-of-views page. Leaving that page
        ' drops its links and resets the form.
        If e.OldPage Is NavPageViewOfViews Then
            ClearVoVLinks()
            ResetForm()
        End If
    End Sub

    Private Sub tmrSearch_Tick(sender As Object, e As EventArgs) Handles tmrSearch.Tick

        ms_Elapsed = DateTime.Now - startTime


        ' While still connecting, the raw SelectedConnection is passed. Otherwise the resolved
        ' connection is passed, together with a False flag.
        If Reporting.Connecting Then
            UpdateSearchTableColumns(Reporting.SelectedConnection)
        Else
            UpdateSearchTableColumns(Reporting.ReturnConnection(Reporting.SelectedConnection), False)
        End If

        ' Elapsed time is shown both in seconds and in minutes with two decimals. For example, 90
        ' seconds gives "90.00" and "1.50".
        tssRowCount.Caption = rm.GetString("str546") & ms_Elapsed.TotalSeconds.ToString("0.00") & rm.GetString("str67") & ms_Elapsed.TotalMinutes.ToString("0.00") & rm.GetString("str547")

    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it must be attached to a menu item at runtime.
    ''' </summary>
    Private Sub btnNumericColumns_ItemClick(sender As Object, e As ItemClickEventArgs)

        Try
            DvgReportResultsColumnView = dvgReportResults.MainView

            ' If ncolumnToAggregateText does not name a column, the lookup fails and the Catch
            ' block logs the error instead of crashing.
            DvgReportResultsColumnView.Columns(ncolumnToAggregateText).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            DvgReportResultsColumnView.Columns(ncolumnToAggregateText).DisplayFormat.FormatString = rm.GetString("str548")
            ' Far alignment right-aligns the numbers in the cells so digits line up.
            DvgReportResultsColumnView.Columns(ncolumnToAggregateText).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
            SetControlGridViewClearMenu(rm.GetString("str209"), rm.GetString("str549"))
        Catch ex As Exception
            ErrorReport(ErrorLogFile, ReportFiles.View.ViewName, rm.GetString("str550") & ex.Message, False, "", "Scripts", 3149, Reporting.ReturnConnection(Reporting.SelectedConnection))
        End Try
    End Sub

    Private Sub btnAtDomain_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtDomain.ItemClick
        Try
            ' Each of these filter buttons writes its resource token into column index 2 of the
            ' focused filter node and then returns focus to the tree. If there is no focused node,
            ' the resulting exception is swallowed silently.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str551"))
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnAtServerName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtServerName.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str552"))
            ' The result of Focus is not used here. The empty If behaves the same as the plain
            ' Focus call in the sibling handlers.
            If TLFilter.Focus() Then

            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnAtDatabase_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtDatabase.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str553"))
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnAtDSN_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtDSN.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str554"))
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnAtWorkstation_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtWorkstation.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str555"))
            If TLFilter.Focus() Then

            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub btnAtUsername_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtUsername.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str556"))
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnAtConnectionUsername_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAtConnectionUsername.ItemClick
        Try
            ' This follows the same pattern as the other filter-token buttons, with its own
            ' resource token written into column 2.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), rm.GetString("str557"))
            TLFilter.Focus()
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
