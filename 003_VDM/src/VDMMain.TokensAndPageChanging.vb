' Handles ribbon, navigation, timer and grid events on the main form. Token buttons write fixed
' @-placeholders into the focused filter-tree node. Save commands send the chosen file name to the
' view or VoV save routine according to its extension. The page-changing handler resets the form
' when the VoV builder page is entered or left, and parameter-grid edits rebuild ?-wrapped
' parameter names. These methods share state through GlobalVars, chiefly CQVFileName,
' ViewChangesMade, SaveViewWithData and SaveFileDialogCanceled. Option Compare Text makes every =
' and <> string comparison here case-insensitive; string methods such as EndsWith and Replace are
' not affected.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraEditors
Imports DevExpress.XtraExport
Imports DevExpress.XtraPivotGrid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds a fallback name for the parameter being edited in ParameterGrid. When a name or type
    ''' edit leaves the parameter's Name empty, this value is put back. It is then cleared, so it is
    ''' used at most once per edit.
    ''' </summary>
    Private CurrentParameterName As String
    'TEMPO Declaration for reporting

    Private Sub BtnAtXDaysAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDaysAgo.ItemClick
        ' Writes the token into the third column (index 2) of the focused filter node, then gives
        ' keyboard focus back to the tree. If no node is focused, FocusedNode is Nothing and the
        ' exception is caught and ignored, so the click does nothing. Each token button below
        ' follows this same pattern with its own placeholder.
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XDaysAgo")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Same insertion as above, with the days-forward placeholder instead of days-back.
    ''' </summary>
    Private Sub BtnAtXDaysOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDaysOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XDaysOut")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXDayYMonthsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDayYMonthsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XDayYMonthsAgo")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXDayYMonthsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDayYMonthsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XDayYMonthsOut")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXMonthsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsAgo")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXMonthsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsOut")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXYearsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXYearsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsAgo")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXYearsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXYearsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsOut")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ISaveWithData_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles iSaveWithData.ItemClick
        ' A file name ending in VDME or VDMVE is treated as an encrypted view and is refused with
        ' the message at the Else branch. The name is upper-cased first, so "report.vdme" is
        ' caught as well.
        If GlobalVars.CQVFileName.ToUpper.EndsWith("VDME") = False And GlobalVars.CQVFileName.ToUpper.EndsWith("VDMVE") = False Then
            SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm;*.vdmv"
            SaveFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
            ' Keeps the previous file name before the dialog runs, so other code can still see
            ' which view was open before this save.
            GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
            SaveFileDialog1.FileName = GlobalVars.CQVFileName
            Dim result As DialogResult = SaveFileDialog1.ShowDialog()
            GlobalVars.CQVFileName = SaveFileDialog1.FileName
            ' Comparing a DialogResult with vbCancel works because both have the numeric value 2
            ' for Cancel.
            If result <> vbCancel Then
                GlobalVars.Usage.ViewSavedWithData += 1
                ' The flag is on only while the save call runs. The Finally block turns it off
                ' even if the save throws, so a later ordinary save does not include data. The
                ' exception itself still propagates to the caller.
                GlobalVars.SaveViewWithData = True
                'AWS48
                'The below code will save the view or save the VoV.
                Try
                    ' The extension of the chosen file picks the save routine: .VDM saves the
                    ' current view and .VDMV saves the view of views.
                    If System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper() = ".VDM" Then
                        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                    ElseIf System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper() = ".VDMV" Then
                        ' The VoV object takes the full chosen path as its ViewName before it is
                        ' written out.
                        Dim vov As ViewInfo = GlobalVars.RunInfo.ReturnView
                        vov.ViewName = GlobalVars.CQVFileName

                        CustomView.SaveVoVQuery(vov, False, False)
                    End If
                Finally
                    GlobalVars.SaveViewWithData = False
                End Try

                ' The window title is rebuilt from the new file name once the save branch has
                ' finished.
                Text = GetFormText(GlobalVars.CQVFileName)
            End If
        Else
            XtraMessageBox.Show("Cannot save an encrypted view.")
        End If
    End Sub

    ''' <summary>
    ''' Runs before the frame switches pages. Setting e.Cancel and putting SelectedPage back to
    ''' e.OldPage keeps the user on the current page.
    ''' </summary>
    Private Sub NavigationFrameMain_SelectedPageChanging(sender As Object, e As DevExpress.XtraBars.Navigation.SelectedPageChangingEventArgs) Handles NavigationFrameMain.SelectedPageChanging
        'AWS83 - So we do not show the autocomplete prompts when switching between tabs.
        CloseAdvancedQueryAutocomplete()

        ' Leaving the profiles page always clears the email form, whatever page comes next.
        If e.OldPage Is NavPageProfiles Then
            ResetEmailForm()
        End If
        If e.Page Is NavPageViewOfViews Then
            ' Coming from the formulas page only resets the formulas form. No save prompt is shown
            ' and the loaded view is kept.
            If e.OldPage Is NavPageFormulas Then
                ResetFormFormulas()
            Else
                ' The loaded view is not reset while Finished Reports is visible; the user is only
                ' asked to close it first.
                If FinishedReporting.Visible Then
                    XtraMessageBox.Show("Please save your changes in Finished Reports and close Finished Reports before resetting this view.")
                Else
                    If GlobalVars.ViewChangesMade = True Then
                        'This Function will check for changes to the view when a new page is selected.
                        Dim result As DialogResult = ShowSaveChangesPrompt(False)
                        Select Case result
                            Case vbYes
                                ' Runs the normal save command. If the user cancels its file
                                ' dialog, SaveFileDialogCanceled is set and the reset block below
                                ' is skipped, so the current view stays loaded.
                                iSave.PerformClick()
                                If GlobalVars.SaveFileDialogCanceled = False Then
                                    ribbonPageExportNoPreview.Enabled = True
                                    GlobalVars.RunInfo.IsVoV = False
                                    GlobalVars.LoadedView = ""
                                    ' The reset sequence below is repeated in every branch that
                                    ' enters the VoV builder. It clears VoV state and the loaded
                                    ' view, resets the form and group totals, and shows the VoV
                                    ' buttons only for a view that is neither view-only nor
                                    ' encrypted. It then bolds the VoV navigation item and
                                    ' disables Search and Save As.
                                    ResetForm()
                                    GlobalVars.OpenedVDMFile = False
                                    GlobalVars.GroupTotalsInfo.Clear()
                                    HideButtons()
                                    lblSelectedPage.Text = "VoV Builder"
                                    ResetNavBarItems()
                                    If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                                        BtnClearVoVLinks.Visible = True
                                        BtnRebuildVoV.Visible = True
                                        BtnAddVoVView.Visible = True
                                    End If
                                    ' The size delta is cleared before the bold font is built from
                                    ' the current appearance font. It is then set again from the
                                    ' height scale, so the final size comes from GetFontSizeDelta.
                                    nbiViewOfViews.Appearance.FontSizeDelta = 0
                                    nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                                    nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
                                    btnSearch.Enabled = False
                                    iSaveAs.Enabled = False
                                End If
                                Exit Select
                            Case vbNo
                                ribbonPageExportNoPreview.Enabled = True
                                GlobalVars.RunInfo.IsVoV = False
                                GlobalVars.LoadedView = ""
                                ResetForm()
                                GlobalVars.OpenedVDMFile = False
                                GlobalVars.GroupTotalsInfo.Clear()
                                HideButtons()
                                lblSelectedPage.Text = "VoV Builder"
                                ResetNavBarItems()
                                If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                                    BtnClearVoVLinks.Visible = True
                                    BtnRebuildVoV.Visible = True
                                    BtnAddVoVView.Visible = True
                                End If
                                nbiViewOfViews.Appearance.FontSizeDelta = 0
                                nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                                nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
                                btnSearch.Enabled = False
                                iSaveAs.Enabled = False
                                Exit Select
                            Case vbCancel
                                'stay on page
                                e.Cancel = True
                                ' Putting SelectedPage back as well as setting e.Cancel keeps the
                                ' frame on the old page.
                                NavigationFrameMain.SelectedPage = e.OldPage
                                Exit Select
                        End Select
                    Else
                        'AWS-2352 Add prompt to user if items are unsaved.
                        If GlobalVars.CQVFileName <> "" Then
                            ' With no unsaved changes but a file still open, the user must agree
                            ' to close it. No and Cancel both keep the old page.
                            Select Case ShowDevExpressYesNoCancelPrompt("VoV builder needs to close the current view.  Would you like to continue?", "Close View", MessageBoxIcon.Warning)
                                Case vbYes
                                    ribbonPageExportNoPreview.Enabled = True
                                    GlobalVars.RunInfo.IsVoV = False
                                    GlobalVars.LoadedView = ""
                                    ResetForm()
                                    GlobalVars.OpenedVDMFile = False
                                    GlobalVars.GroupTotalsInfo.Clear()
                                    HideButtons()
                                    lblSelectedPage.Text = "VoV Builder"
                                    ResetNavBarItems()
                                    If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                                        BtnClearVoVLinks.Visible = True
                                        BtnRebuildVoV.Visible = True
                                        BtnAddVoVView.Visible = True
                                    End If
                                    nbiViewOfViews.Appearance.FontSizeDelta = 0
                                    nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                                    nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
                                    btnSearch.Enabled = False
                                    iSaveAs.Enabled = False
                                Case vbNo
                                    e.Cancel = True
                                    NavigationFrameMain.SelectedPage = e.OldPage
                                Case vbCancel
                                    e.Cancel = True
                                    NavigationFrameMain.SelectedPage = e.OldPage
                            End Select
                        Else
                            ' Nothing is loaded, so the form is reset without any prompt.
                            ribbonPageExportNoPreview.Enabled = True
                            GlobalVars.RunInfo.IsVoV = False
                            GlobalVars.LoadedView = ""
                            ResetForm()
                            GlobalVars.OpenedVDMFile = False
                            GlobalVars.GroupTotalsInfo.Clear()
                            HideButtons()
                            lblSelectedPage.Text = "VoV Builder"
                            ResetNavBarItems()
                            If GlobalVars.ViewOnly = False And GlobalVars.EncryptedView = False Then
                                BtnClearVoVLinks.Visible = True
                                BtnRebuildVoV.Visible = True
                                BtnAddVoVView.Visible = True
                            End If
                            nbiViewOfViews.Appearance.FontSizeDelta = 0
                            nbiViewOfViews.Appearance.Font = New Font(nbiViewOfViews.Appearance.Font, FontStyle.Bold)
                            nbiViewOfViews.Appearance.FontSizeDelta = GetFontSizeDelta(GlobalVars.heightscale)
                            btnSearch.Enabled = False
                            iSaveAs.Enabled = False
                        End If
                    End If
                End If
            End If
        ElseIf e.OldPage Is NavPageViewOfViews Then
            ' Leaving the VoV builder for any page clears the builder first and then the main
            ' form.
            ResetFormVoVBuilder()
            ResetForm()
        End If

    End Sub


    ''' <summary>
    ''' Fires repeatedly during a search. It refreshes the connection status and shows the time
    ''' elapsed since StartSearchTime.
    ''' </summary>
    Private Sub TmrSearch_Tick(sender As Object, e As EventArgs) Handles tmrSearch.Tick
        'TEMPO;  Leave at new time.
        TotalSearchTime = DateTime.Now - StartSearchTime
        ' While a connection is still being made, the selected connection itself is passed.
        ' Otherwise the resolved connection object is passed with False.
        If GlobalVars.AppConnections.Connecting = True Then
            GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.SelectedConnection)
        Else
            GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)
        End If
        ' Both figures are the same total elapsed time in two units, not minutes plus seconds. For
        ' example, 95 seconds gives "Search Time 95 Seconds/1.58 Minutes", because N0 rounds 95.0
        ' and N2 rounds 1.5833. Group and decimal separators follow the current culture.
        tssRowCount.Caption = "Search Time " & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes"

    End Sub
    Private Sub DetailDateOption7_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            ' Stores the grid's main view in GlobalVars, then formats the column named by
            ' SelectedColumnName as a date-time value.
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            ' The format uses a 12-hour clock (hh) together with the AM/PM designator (tt).
            GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
            ' Far alignment right-aligns the formatted dates in the cells.
            GlobalVars.DvgReportResultsColumnView.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            ' Records the chosen date option so the formatting can be applied again later.
            RememberFormatting("Date", "D7")
        Catch ex As Exception
            ' A failure, for example when no column matches SelectedColumnName, is written to the
            ' log instead of being shown to the user.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName,
                                        "Error applying date format - Details. " & ex.Message,
                                        False, "",
                                        "Error",
                                        3149,
                                        GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                                        Nothing)
        End Try
    End Sub
    Private Sub BtnAtConnectionUsername_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtConnectionUsername.ItemClick
        ' These environment tokens use the same insertion pattern as the date tokens above.
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@ConnectionUsername")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtDatabase_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtDatabase.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@Database")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtDSN_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtDSN.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@DSN")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtDomain_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtDomain.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@Domain")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtWorkstation_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWorkstation.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@Workstation")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtUsername_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtUsername.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@Username")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtServerName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtServerName.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@ServerName")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnVisualizeDesigner_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnVisualizeDesigner.ItemClick
        OpenVisualizeDesigner()
    End Sub
    ''' <summary>
    ''' Opens the Visualize designer. It requires existing data and a saved file name, and offers to
    ''' save or to search first.
    ''' </summary>
    Private Sub OpenVisualizeDesigner()

        ' The view is captured before any save below, and its Version and ViewName are updated
        ' only after the save has run.
        Dim vi As ViewInfo = GlobalVars.RunInfo.ReturnView
        ' Data counts as present when any one of the filtered binding table, the filtered summary
        ' table or the VoV dataset has content.
        If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count > 0 Or GlobalVars.dtSummaryFiltered.Rows.Count > 0 Or GlobalVars.dsVoV.Tables.Count > 0 Then
            If GlobalVars.CQVFileName <> "" Then
                Visualize.Show()
            Else 'The design is isolated until a view has been saved.
                SaveFileDialog1.Filter = GlobalVars.ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                SaveFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
                ' DefaultExt means a name typed without an extension is saved as .vdm.
                SaveFileDialog1.DefaultExt = ".vdm"
                GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                SaveFileDialog1.FileName = GlobalVars.CQVFileName
                Dim result As DialogResult = SaveFileDialog1.ShowDialog()
                GlobalVars.CQVFileName = SaveFileDialog1.FileName
                If result <> vbCancel Then
                    If System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                    Else
                        If System.IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                            CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                        End If
                    End If
                    ' After a successful save, the view is marked as unchanged, the title is
                    ' updated and the saved-views counter is increased.
                    GlobalVars.ViewChangesMade = False
                    Text = GetFormText(GlobalVars.CQVFileName)
                    GlobalVars.Usage.ViewsSaved += 1
                    ' A new Version is parsed from the application version's string form, so vi
                    ' gets its own instance.
                    vi.Version = New Version(GlobalVars.AppVersion.ToString)
                    If vi.ViewName = "" Then
                        vi.ViewName = GlobalVars.CQVFileName
                    End If
                    Visualize.Show()
                Else
                    ' If the dialog is cancelled, the designer is not opened and the cancel flag
                    ' is set.
                    GlobalVars.SaveFileDialogCanceled = True
                End If

            End If
        Else
            ' With no data, a custom Yes/No box offers to run the search first. The answer is read
            ' back as the string "Yes" before the box is disposed.
            Dim message As VDMYesNoMessageBox = New VDMYesNoMessageBox
            message.LabelControl1.Text = "This View does not have Visualized Data.  Visualize requires data to be present for the initial setup.  The View will search now.  Would you like to continue?"
            message.YesNoType = "Search View"
            message.ShowDialog()

            If message.Response = "Yes" Then
                VDMInitiateSearch()
            End If
            message.Dispose()

            ' Navigation moves to the view item whatever the answer was.
            NavBarMain.SelectedItem = NavBarItemView
        End If
    End Sub

    Private Sub ParameterGrid_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles ParameterGrid.CellValueChanged
        Try
            ' Edits to a library parameter are saved back to the library. Edits to a view
            ' parameter update the view's list box and mark the view as changed.
            If IsEditingParameterLibraryParameter() Then
                If e.Row.Name = "rowType" Or e.Row.Name = "rowName" Then
                    Dim tmpParameter As ViewParameter = ParameterGrid.SelectedObject
                    If tmpParameter.Name = "" Then
                        tmpParameter.Name = CurrentParameterName
                    End If
                    CurrentParameterName = ""
                    ' Keeps only ASCII letters, digits and spaces, which also removes any ?
                    ' characters. For example, "my_param #1" becomes "myparam 1" and then
                    ' "?myparam 1?". An empty result becomes "??".
                    tmpParameter.Name = Regex.Replace(tmpParameter.Name, "[^a-zA-Z0-9 ]", "")
                    tmpParameter.Name = "?" & tmpParameter.Name.Replace("?", "") & "?"
                    ParameterGrid.SelectedObject = tmpParameter
                    ParameterGrid.Refresh()
                ElseIf e.Row.Name = "rowDateTimePickerType" Then
                    Dim tmpParameter As ViewParameter = ParameterGrid.SelectedObject
                    ' Convert.ToString turns a null cell value into an empty string, so it falls
                    ' into the Else branch.
                    If Convert.ToString(e.Value) = "Date and Time" Then
                        ' With NLSDates on, both picker types use "yyyy-MM-dd". Otherwise "Date
                        ' and Time" uses "MM/dd/yyyy", and any other type uses "d", the current
                        ' culture's short date pattern.
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            tmpParameter.DateFormat = "yyyy-MM-dd"
                        Else
                            tmpParameter.DateFormat = "MM/dd/yyyy"
                        End If
                    Else
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            tmpParameter.DateFormat = "yyyy-MM-dd"
                        Else
                            tmpParameter.DateFormat = "d"
                        End If
                    End If
                End If
                ' Runs after every edit in the library branch, including rows other than name,
                ' type and picker type.
                PersistSelectedParameterLibraryParameter()
            Else
                If e.Row.Name = "rowType" Or e.Row.Name = "rowName" Then
                    Dim tmpV As ViewInfo = GlobalVars.RunInfo.ReturnView

                    '190022 - Fix to stop crashing when switching some parameters.
                    ParameterScrollableControl.Controls.Clear()

                    Dim tmpParameter As ViewParameter = ParameterGrid.SelectedObject
                    If tmpParameter.Name = "" Then
                        tmpParameter.Name = CurrentParameterName
                    End If
                    CurrentParameterName = ""
                    tmpParameter.Name = Regex.Replace(tmpParameter.Name, "[^a-zA-Z0-9 ]", "")
                    tmpParameter.Name = "?" & tmpParameter.Name.Replace("?", "") & "?"
                    ' The list box shows the name without its ? markers. If nothing is selected in
                    ' the list, SelectedIndex is -1 and this throws. The catch then reports it,
                    ' so the grid keeps the new name but the list does not.
                    ViewParameterListbox.Items(ViewParameterListbox.SelectedIndex) = tmpParameter.Name.Replace("?", "")

                    ParameterGrid.SelectedObject = tmpParameter
                    ParameterGrid.Refresh()
                    ' Only name and type edits mark the view as changed; a date-picker type edit
                    ' in this branch does not call ChangesMade.
                    GlobalVars.ChangesMade()
                ElseIf e.Row.Name = "rowDateTimePickerType" Then
                    Dim tmpParameter As ViewParameter = ParameterGrid.SelectedObject
                    ' e.Value is an Object here, so this comparison is late-bound, and Option
                    ' Compare Text makes it case-insensitive.
                    If e.Value = "Date and Time" Then
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            tmpParameter.DateFormat = "yyyy-MM-dd"
                        Else
                            tmpParameter.DateFormat = "MM/dd/yyyy"
                        End If
                    Else
                        If GlobalVars.VDMSettings.NLSDates = True Then
                            tmpParameter.DateFormat = "yyyy-MM-dd"
                        Else
                            tmpParameter.DateFormat = "d"
                        End If
                    End If
                End If

            End If


        Catch ex As Exception
            ' Any failure in either branch is reported in a message box, and the edit already made
            ' in the grid stays in place.
            XtraMessageBox.Show("Error updating parameter. " & ex.Message)
        End Try
    End Sub


End Class
