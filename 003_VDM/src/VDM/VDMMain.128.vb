' Handles the report-workflow ribbon buttons on the main form. Saving checks the NorthData version
' against the application's version, asks the user to confirm if they differ, saves the open view
' to disk and then sends its text to Onosys.SaveReport on the selected connection. Loading a
' completed report does the reverse: Onosys.CompletedOpen returns the view text, the JSON result
' tables and the saved parameters, and these rebuild the view, restore parameter values and bind
' the grids or the VoV combo. The date-settings handlers write fixed relative-date phrases into
' the focused filter node. Option Compare Text makes the string comparisons with = ignore case,
' such as "Success", "Yes" and "Summary".
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnSaveWR_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnSaveWR.ItemClick

        Try
            ' Only the first three dot-separated parts are used, so a fourth revision part is
            ' ignored. A version with fewer than three parts throws on the indexing, and the Catch
            ' below handles it.
            Dim fnND As String = NorthDataVersion.ToString()
            '03.21.00
            Dim sNDComponents As String() = fnND.Split(".")
            Dim sAppComponents As String() = Application.ProductVersion.Split(".")

            ' Version compares each part as a number, so the text "03.21.00" becomes 3.21.0, and
            ' 3.9.0 counts as lower than 3.21.0.
            Dim NDVersion As Version = New Version(sNDComponents(0) & "." & sNDComponents(1) & "." & sNDComponents(2))
            Dim AppVersion As Version = New Version(sAppComponents(0) & "." & sAppComponents(1) & "." & sAppComponents(2))
            LogInformation(LogUserName, LogMachineName, "Saving Report", False, "BtnSaveWR_ItemClick", "Main", 11775, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
            Dim compatible As Boolean = True
            If NDVersion <> AppVersion Then
                ' 99.99.99 only shows a notice and leaves compatible True, so the save goes ahead
                ' without a confirmation.
                If NDVersion.ToString = "99.99.99" Then
                    Dim resultDlg As DialogResult = XtraMessageBox.Show("Using version 99.99.99 of NorthData")
                Else
                    ' When either side is newer, any response other than "Yes" sets compatible to
                    ' False and skips the whole save. Because of Option Compare Text, "yes" also
                    ' counts as a match.
                    If NDVersion > AppVersion Then
                        Dim frmYesNo As New VDMYesNoMessageBox
                        frmYesNo.LabelControl1.Text = "The version of NorthData currently in use. (" & NDVersion.ToString() & ")is newer than the version of " & Application.ProductName &
                            " (" & AppVersion.ToString() & ") please continue with caution. " & Application.ProductName & " may not opperate as expected"
                        frmYesNo.YesNoType = "AllItems"
                        Dim resultDlg As DialogResult = frmYesNo.ShowDialog()
                        If frmYesNo.Response = "Yes" Then

                        Else
                            compatible = False
                        End If
                    ElseIf AppVersion > NDVersion Then
                        Dim frmYesNo As New VDMYesNoMessageBox
                        frmYesNo.LabelControl1.Text = "The version of " & Application.ProductName &
                            " (" & AppVersion.ToString() & ") is newer than the version of NorthData currently in use. (" & NDVersion.ToString() & ") " &
                            "Please continue with caution. " & Application.ProductName & " may not opperate as expected"
                        frmYesNo.YesNoType = "AllItems"
                        frmYesNo.ShowDialog()
                        If frmYesNo.Response = "Yes" Then

                        Else
                            compatible = False
                        End If
                    End If
                End If
            End If
            If compatible = True Then
                LogInformation(LogUserName, LogMachineName, "Check for add-ons to Save", False, "BtnSaveWR_ItemClick", "Main", 11776, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))

                ' Clicking iSave first writes the current view to its file, so the file read below
                ' holds the state the user sees.
                iSave.PerformClick()

                ' ViewName is used as the file path. Each line gets a trailing comma, so the lines
                ' a, b and c become "a,b,c,". An empty file sends "".
                Dim viewLines As String() = File.ReadAllLines(CurrentContainer.ReturnView().ViewName)
                Dim viewText As String = ""
                Dim connectionResult, saveResult As String
                For i As Integer = 0 To viewLines.Count - 1
                    viewText = viewText & viewLines(i) & ","
                Next
                ' If the check fails, a reopen is attempted. SaveReport is then called whatever
                ' the reopen returned.
                connectionResult = Onosys.CheckConnection(DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
                If connectionResult <> "Success" Then
                    Dim reopened As Boolean = DatabaseConnections.ReOpenConnection(DatabaseConnections.SelectedConnection)
                End If
                saveResult = Onosys.SaveReport(DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection), viewText)
                ' Onosys.SaveReport reports success as the literal "Success". Any other return is
                ' shown to the user as is.
                If saveResult = "Success" Then
                    XtraMessageBox.Show("Report " & Path.GetFileNameWithoutExtension(CurrentContainer.ReturnView().ViewName) & " saved to " & DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection).ConnectionName)
                Else
                    Dim resultDlg As DialogResult = XtraMessageBox.Show(saveResult)
                End If
            End If

        Catch ex As Exception
            ' Only a fixed text is logged here. The exception message appears only in the dialog.
            LogInformation(LogUserName, LogMachineName, "Error Saving", False, "BtnSaveWR_ItemClick", "Main", 11777, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
            Dim resultDlg As DialogResult = XtraMessageBox.Show("Error Saving: " & vbCrLf &
             ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a completed report and restores its view, parameter values and result
    ''' data without running the query again.
    ''' </summary>
    Private Sub LoadCompletedReport()
        Dim wrOpenCompleted As New WROpenCompleted
        Dim resultDlg As DialogResult = wrOpenCompleted.ShowDialog
        ' An empty SelectedReport, for example after a cancel, skips all loading. The dialog is
        ' still disposed at the end.
        If wrOpenCompleted.SelectedReport <> "" Then
            Dim OnosysReturnOC As OpenCompletedResult = Onosys.CompletedOpen(DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection), wrOpenCompleted.SelectedReport, wrOpenCompleted.SelectedStorageID)
            LogInformation(LogUserName, LogMachineName, OnosysReturnOC.Message, False, "BtnWROpenCompleted_ItemClick", "Main", 11475, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
            ' Splitting on both "@@" and "," with empty entries removed turns the stored view text
            ' back into lines. For example, "a@@b,c," gives a, b and c, which matches the
            ' comma-joined text that the save sends.
            Dim onosysJobDef As String() = OnosysReturnOC.View.Split(New String() {"@@", ","}, StringSplitOptions.RemoveEmptyEntries)
            Dim Settings As New JsonSerializerSettings

            Settings.Converters = New JsonConverter() {New DataSetConverter(Of TypeInferringDataTableConverter)()}
            ' The same settings deserialize both the output DataSet and the parameter list, so the
            ' custom DataSet converter applies to both calls.
            Dim ds As DataSet = JsonConvert.DeserializeObject(Of DataSet)(OnosysReturnOC.Output, Settings)
            Dim ret As List(Of WRCompletedParameters) = JsonConvert.DeserializeObject(Of List(Of WRCompletedParameters))(OnosysReturnOC.Parameters, Settings)
            ' ViewOfViews is cleared before ReadViews builds the view from the job-definition
            ' lines instead of from a file.
            ViewOfViews = ""

            CurrentContainer.View = ViewOperations.ReadViews(wrOpenCompleted.SelectedReport, False, False, onosysJobDef)
            SetAndCreateStatement()
            EnableRibbonControls(DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection), False)
            ribbonPageExportNoPreview.Enabled = True
            ' For each view parameter, the first saved entry with the same name, compared without
            ' case, supplies its QueryValue. Parameters with no saved match keep the value
            ' ReadViews gave them, and later duplicates in ret are ignored.
            For i = 0 To CurrentContainer.View.Parameters.Count - 1
                For j = 0 To ret.Count - 1
                    If CurrentContainer.View.Parameters(i).Name = ret(j).Name Then
                        CurrentContainer.View.Parameters(i).Value = ret(j).QueryValue
                        Exit For
                    End If
                Next
            Next

            DataHasBeenQueried = True

            BindPamateres()
            ' The title suffix marks that the grid shows stored, filtered results.
            Me.Text = GetFormText(CurrentContainer.View.ViewName) & " - [Filtered]"
            ' A view of views is copied into CurrentContainer.VoV so the job list below can read
            ' VoVJobs from it.
            If CurrentContainer.View.IsVoV Then
                CurrentContainer.VoV = CurrentContainer.View
                CurrentContainer.IsVoV = True

                ' A Summary or Individual view keeps the whole DataSet in frmVoVSummary and lists
                ' one combo entry per job instead of binding the grids.
                If CurrentContainer.View.VoVOption = "Summary" OrElse CurrentContainer.View.VoVOption = "Individual" Then
                    frmVoVSummary = ds
                    ' Individual entries show only the job's file name. Summary entries show the
                    ' full ViewName plus its summary type, and only this branch makes the combo
                    ' visible.
                    For i = 0 To CurrentContainer.VoV.VoVJobs.Count - 1
                        Dim j1 As New DevExpress.XtraEditors.Controls.ImageListBoxItem
                        j1.ImageOptions.ImageIndex = 42
                        If CurrentContainer.VoV.VoVOption = "Individual" Then
                            j1.Value = Path.GetFileName(CurrentContainer.VoV.VoVJobs(i).ViewName)
                            Dim idx = CmbVoVViews.Properties.Items.Add(j1.Value)
                        Else
                            CmbVoVViews.Visible = True
                            j1.Value = CurrentContainer.VoV.VoVJobs(i).ViewName & " - " & CurrentContainer.VoV.VoVJobs(i).VoVSummaryType
                            CmbVoVViews.Properties.Items.Add(j1.Value)
                        End If
                    Next
                    ' Selecting the first entry displays the first job without user action.
                    CmbVoVViews.SelectedIndex = 0
                Else
                    ' Table 0 fills the detail grid and the filtered binding table, so the output
                    ' must contain at least one table. A second table, if present, fills the
                    ' summary grid and CurrentTable.
                    dvgReportResults.DataSource = ds.Tables(0)
                    DatabaseConnections.BindingTableFiltered = ds.Tables(0)
                    If ds.Tables.Count > 1 Then
                        dvgSummary.DataSource = ds.Tables(1)
                        CurrentTable = ds.Tables(1)
                    End If

                End If
            Else

                dvgReportResults.DataSource = ds.Tables(0)
                DatabaseConnections.BindingTableFiltered = ds.Tables(0)
                If ds.Tables.Count > 1 Then
                    dvgSummary.DataSource = ds.Tables(1)
                    CurrentTable = ds.Tables(1)
                End If

            End If

            ' Date ranges are set after the parameters and data are in place.
            SetDateRanges()
        End If
        wrOpenCompleted.Dispose()

    End Sub

    ''' <summary>
    ''' Errors are logged together with their message, but the user sees no dialog.
    ''' </summary>
    Private Sub BtnWROpenCompleted_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnWROpenCompleted.ItemClick
        Try
            OpenCompletedReport()
        Catch ex As Exception
            LogInformation(LogUserName, LogMachineName, "Error Opening Completed Report: " & ex.Message, False, "BtnWROpenCompleted_ItemClick", "VDMMain", 11471, DatabaseConnections.ReturnConnection(DatabaseConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The settings form is modal, and its result is not used here.
    ''' </summary>
    Private Sub BtnWRAppSettings_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnWRAppSettings.ItemClick
        Dim wrconnForm As New WRConnectionForm
        Dim resultDlg As DialogResult = wrconnForm.ShowDialog
    End Sub

    ''' <summary>
    ''' Counts the add in the usage statistics before opening a blank tab with no file.
    ''' </summary>
    Private Sub BtnAddJSONFile_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddJSONFile.ItemClick
        CurrentUsage.DBFAdd += 1
        AddTab("NewBlank", "")
    End Sub
#Region "Date Settings"
    ''' <summary>
    ''' Each date handler writes a fixed phrase into column 2 of the focused TLFilter node and then
    ''' returns focus to the tree. Any exception, such as having no focused node, is swallowed, so
    ''' nothing changes.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "Between X Quarter Y Years Ago")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores the phrase verbatim. Here Y is the quarter and X the years, the reverse of the "Ago"
    ''' phrases.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "Between Y Quarters X Years Out")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This end-of-quarter variant calls Focus as a statement. The effect is the same as the
    ''' handlers that assign its result to b.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgoEndDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At End of X Quarter Y Years Ago")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Beginning-of-quarter counterpart of the phrase above.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsAgoStartDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At beginning of X Quarter Y Years Ago")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Forward-looking end-of-quarter phrase, with Y as the quarter and X as the years.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOutEndDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At End of Y Quarter X Years Out")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Forward-looking beginning-of-quarter phrase.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOutStartDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXQuarterYYearsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At beginning of Y Quarter X Years Out")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Week-based phrases follow the same pattern, with a single X for the number of weeks.
    ''' </summary>
    Private Sub BtnAtXWeeksAgoEndDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXWeeksAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At End of X Weeks Ago")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Start-of-week counterpart of "At End of X Weeks Ago".
    ''' </summary>
    Private Sub BtnAtXWeeksAgoStartDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXWeeksAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At Beginning of X Weeks Ago")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Future end-of-week phrase.
    ''' </summary>
    Private Sub BtnAtXWeeksOutEndDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXWeeksOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At End of X Weeks Out")
            Dim b As Boolean = TLFilter.Focus
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Future start-of-week phrase, the last of the date choices.
    ''' </summary>
    Private Sub BtnAtXWeeksOutStartDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAtXWeeksOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "At Beginning of X Weeks Out")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
End Namespace
