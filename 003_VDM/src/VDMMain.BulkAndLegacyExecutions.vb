' Handles the scheduler editing events of the main form: checking and unchecking executions and
' views, creating many executions at once from a template and a table of values, editing
' properties in the grid, importing legacy job files, and logging appointment changes. Views live
' in SchedulerVariables.ASJob.Views, and the executions being edited belong to
' SchedulerVariables.SelectedASView. Each execution and view is matched to its list item only by
' text, so LstExecutions item text must equal the JobName and LstSchedulerViews item text must
' equal the View. Option Compare Text makes every "=" string comparison here ignore case, so
' "Sales" matches "sales". Most edits end by calling SchedulerJobChanges.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid.Events
Imports commonfunctions

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    Private Sub LstExecutions_ItemCheck(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstExecutions.ItemCheck
        ' The execution is found through the checked item's text. If two jobs share a name, only
        ' the first one is changed.
        For Each TmpExec As SchedulerExecution In SchedulerVariables.SelectedASView.Executions
            If TmpExec.JobName = LstExecutions.GetItemText(e.Index) Then
                ' The indeterminate state (2) also counts as enabled, because only state 0 gives
                ' False.
                TmpExec.Enabled = If(e.State = 0, False, True)
                'item.state       0 = unchecked, 1 = checked, 2 = indeterminate
                'execution.enabled  False = unchecked, True = checked
                SchedulerJobChanges()

                ' Stopping at the first match is what leaves a second execution with the same name
                ' unchanged.
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Opens the bulk wizard on an empty execution and, unless the user cancels, turns each row of
    ''' the wizard's table into its own execution under the selected view.
    ''' </summary>
    Private Sub BtnBulkExecutionCreation_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnBulkExecutionCreation.ItemClick
        ' With no rows in the binding table there is nothing to create executions from, so the
        ' wizard is never shown.
        If AppConnections.BindingTable.Rows.Count <= 0 Then Exit Sub

        ' The wizard fills in this new execution as the template; its text fields may hold column
        ' names that CreateBulkExecutions later replaces row by row.
        Dim BulkWizard As New SchedulerWizardbulk
        BulkWizard.ASJob = New SchedulerExecution
        ' The template is tied to the selected view's name, so every clone made from it belongs to
        ' that view.
        BulkWizard.ASJob.View = SchedulerVariables.SelectedASView.View

        ' The wizard gets a copy, so nothing it does to its table can change
        ' AppConnections.BindingTable; whatever table it holds when it closes is what the
        ' executions are built from.
        BulkWizard.SourceTable = AppConnections.BindingTable.Copy

        ' Any result other than Cancel goes ahead, not only OK.
        If BulkWizard.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            CreateBulkExecutions(BulkWizard.ASJob, BulkWizard.SourceTable)
            SchedulerJobChanges()
        End If
        ' The wizard is disposed and dropped on both paths, and a full garbage collection is
        ' forced after it closes.
        BulkWizard.Dispose()
        BulkWizard = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Each template text field is read as a possible column name: when a column of SourceTable has
    ''' exactly that name, the field is replaced with that row's cell, otherwise the template text
    ''' is kept. For example, with JobName "Region" and rows Region = North and Region = South, two
    ''' executions named North and South are made; with JobName "Daily" and no such column, every
    ''' execution is named Daily. Each row gives one execution, added to the selected view and to
    ''' the list as checked.
    ''' </summary>
    Private Sub CreateBulkExecutions(ByVal BaseExecution As SchedulerExecution, ByVal SourceTable As DataTable)
        Try

            ' A table with no rows adds nothing, and SchedulerJobChanges is still called by the
            ' caller.
            For Each Row As DataRow In SourceTable.Rows
                ' Every row starts again from BaseExecution.Clone, and its own fields are looked
                ' up as column names before they are overwritten.
                Dim TmpJob As SchedulerExecution = BaseExecution.Clone
                ' An empty (DBNull) cell gives an empty text.
                If CheckIfColumn(TmpJob.JobName, SourceTable) Then TmpJob.JobName = BulkCellText(Row(SourceTable.Columns(TmpJob.JobName).Ordinal))
                ' The same lookup then runs for the connection profile, every export section's
                ' file name and location, and the mail fields, in the same way as the job name.
                If CheckIfColumn(TmpJob.ConnectionProfileName, SourceTable) Then TmpJob.ConnectionProfileName = BulkCellText(Row(SourceTable.Columns(TmpJob.ConnectionProfileName).Ordinal))
                If CheckIfColumn(TmpJob.Details.FileName, SourceTable) Then TmpJob.Details.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.Details.FileName).Ordinal))
                If CheckIfColumn(TmpJob.Details.ExportLocation, SourceTable) Then TmpJob.Details.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.Details.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.CombinedExport.FileName, SourceTable) Then TmpJob.CombinedExport.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.CombinedExport.FileName).Ordinal))
                If CheckIfColumn(TmpJob.CombinedExport.ExportLocation, SourceTable) Then TmpJob.CombinedExport.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.CombinedExport.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.EmailCC, SourceTable) Then TmpJob.EmailCC = BulkCellText(Row(SourceTable.Columns(TmpJob.EmailCC).Ordinal))
                If CheckIfColumn(TmpJob.EmailTo, SourceTable) Then TmpJob.EmailTo = BulkCellText(Row(SourceTable.Columns(TmpJob.EmailTo).Ordinal))
                If CheckIfColumn(TmpJob.MailSubject, SourceTable) Then TmpJob.MailSubject = BulkCellText(Row(SourceTable.Columns(TmpJob.MailSubject).Ordinal))
                If CheckIfColumn(TmpJob.Summary.FileName, SourceTable) Then TmpJob.Summary.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.Summary.FileName).Ordinal))
                If CheckIfColumn(TmpJob.Summary.ExportLocation, SourceTable) Then TmpJob.Summary.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.Summary.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.Pivot.FileName, SourceTable) Then TmpJob.Pivot.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.Pivot.FileName).Ordinal))
                If CheckIfColumn(TmpJob.Pivot.ExportLocation, SourceTable) Then TmpJob.Pivot.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.Pivot.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.Chart.FileName, SourceTable) Then TmpJob.Chart.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.Chart.FileName).Ordinal))
                If CheckIfColumn(TmpJob.Chart.ExportLocation, SourceTable) Then TmpJob.Chart.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.Chart.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.Gauge.FileName, SourceTable) Then TmpJob.Gauge.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.Gauge.FileName).Ordinal))
                If CheckIfColumn(TmpJob.Gauge.ExportLocation, SourceTable) Then TmpJob.Gauge.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.Gauge.ExportLocation).Ordinal))
                If CheckIfColumn(TmpJob.FinishedReport.FileName, SourceTable) Then TmpJob.FinishedReport.FileName = BulkCellText(Row(SourceTable.Columns(TmpJob.FinishedReport.FileName).Ordinal))
                If CheckIfColumn(TmpJob.FinishedReport.ExportLocation, SourceTable) Then TmpJob.FinishedReport.ExportLocation = BulkCellText(Row(SourceTable.Columns(TmpJob.FinishedReport.ExportLocation).Ordinal))

                ' For a parameter, ObjectIdentifier is first removed from its value and the rest
                ' is looked up as a column name. For example, with identifier "#" and value
                ' "#Region#", "Region" is looked up and, if it is a column, the whole value
                ' becomes the row's cell. String.Replace is case-sensitive, unlike the "="
                ' comparisons in this file.
                For Each TmpParam As ViewParameter In TmpJob.Parameters
                    If CheckIfColumn(TmpParam.Value.Replace(TmpParam.ObjectIdentifier, ""), SourceTable) Then TmpParam.Value = BulkCellText(Row(SourceTable.Columns(TmpParam.Value.Replace(TmpParam.ObjectIdentifier, "")).Ordinal))
                Next

                ' Rows with the same value in the name column give executions with the same
                ' JobName; the list lookup in LstExecutions_ItemCheck then reaches only the first
                ' of them.
                SchedulerVariables.SelectedASView.Executions.Add(TmpJob)
                ' The list item is added as checked and uses JobName as its text, which keeps the
                ' match by text working.
                LstExecutions.Items.Add(TmpJob.JobName, True)
            Next
        Catch ex As Exception
            ' An exception ends the whole loop, and executions already added for earlier rows stay
            ' in the view and the list. The failure is only logged and never shown to the user.
            GlobalVars.WriteLog(ProcessID, "", "Error creating bulk executions: " & ex.Message, False, "", "Error", 9022, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' A DBNull cell gives an empty text. Any other value goes through VB's CType conversion, so a
    ''' numeric cell such as 42 becomes "42", and a value that can't be converted throws to the
    ''' caller's Catch.
    ''' </summary>
    Private Function BulkCellText(ByVal Cell As Object) As String
        If IsDBNull(Cell) Then Return ""
        Return CType(Cell, String)
    End Function
    ''' <summary>
    ''' True only when the value exactly names a column of the table; a Nothing template field gives
    ''' False, so it is skipped instead of throwing.
    ''' </summary>
    Private Function CheckIfColumn(ByVal Value As String, ByVal SourceTable As DataTable) As Boolean

        If Value Is Nothing Then Return False
        If SourceTable.Columns.Contains(Value) Then Return True
        Return False
    End Function

    Private Sub LstSchedulerViews_ItemCheck(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstSchedulerViews.ItemCheck
        Try
            ' As with executions, the view is found through the checked item's text, and every
            ' state other than unchecked enables it. Any error is swallowed.
            For Each TmpView As SchedulerView In SchedulerVariables.ASJob.Views
                ' Like the execution lookup, this compares names without regard to case because of
                ' Option Compare Text.
                If TmpView.View = LstSchedulerViews.GetItemText(e.Index) Then
                    TmpView.Enabled = If(e.State = 0, False, True)
                    Exit For
                End If
            Next

            ' This runs even when no view matched the checked item.
            SchedulerJobChanges()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps the lists and the selected view's executions in step with edits made in the property
    ''' grid; the edited row is recognised by its name.
    ''' </summary>
    Private Sub PropertyGridAll_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridAll.CellValueChanged
        If e.Row.Name = "rowJobName" Then
            ' Renaming a job also renames the selected list item, so its text still equals the
            ' JobName that the ItemCheck lookup compares against.
            LstExecutions.Items(LstExecutions.SelectedIndex).Value = e.Value
        End If
        ' Renaming a view updates its list item and also writes the new name into the View of
        ' every execution of the selected view, so they keep pointing at it.
        If e.Row.Name = "rowView" Then
            LstSchedulerViews.Items(LstSchedulerViews.SelectedIndex).Value = e.Value

            For Each TmpExecution In SchedulerVariables.SelectedASView.Executions
                TmpExecution.View = e.Value

            Next
        End If

        ' A change to IncludeInJobEmail is copied to the other executions selected in the list, so
        ' a multi-selection can be set in one edit.
        If e.Row.Name = "rowIncludeInJobEmail" Then
            Try
                For Each TmpItem As DevExpress.XtraEditors.Controls.CheckedListBoxItem In LstExecutions.SelectedItems
                    Dim selectedJob As String = TmpItem.Value.ToString
                    ' The item at SelectedIndex is skipped; only the other selected items are
                    ' updated here.
                    If LstExecutions.Items(LstExecutions.SelectedIndex).Value.ToString = selectedJob Then Continue For
                    For Exec = 0 To SchedulerVariables.SelectedASView.Executions.Count - 1
                        ' Each selected name updates only the first execution with that name,
                        ' compared without regard to case. Any error in this copy is swallowed.
                        If selectedJob = SchedulerVariables.SelectedASView.Executions(Exec).JobName Then
                            SchedulerVariables.SelectedASView.Executions(Exec).IncludeInJobEmail = e.Value
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception

            End Try

        End If
        ' Called after every cell change, including rows that none of the cases above handle.
        SchedulerJobChanges()



    End Sub

    ''' <summary>
    ''' Imports legacy job files: each file becomes one execution under a view named after the job's
    ''' FileName, and that view is created if it doesn't exist yet.
    ''' </summary>
    Private Sub BtnAddLegacyJobs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddLegacyJobs.ItemClick
        Try
            ' The application name is joined directly to the description text of the file filter.
            OFDLegacyASJobs.Filter = GlobalVars.ApplicationName & "Schedule Jobs (*.vdmas)|*.vdmas"
            OFDLegacyASJobs.FileName = ""
            ' Several legacy files can be picked and imported in one go.
            OFDLegacyASJobs.Multiselect = True

            If OFDLegacyASJobs.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
                Dim ProgressPanel As IOverlaySplashScreenHandle = Nothing

                Try
                    ProgressPanel = ShowProgressPanel()
                    Dim ASJobs As New List(Of AutoSchedulerJob)
                    ' Every file is loaded before any of them is converted, so a file that fails
                    ' to load stops the import before anything from this selection is added.
                    For Each CurrentJobFile In OFDLegacyASJobs.FileNames
                        ASJobs.Add(SchedulerVariables.ASJob.LoadASJobLegacy(CurrentJobFile))

                    Next

                    ' Each loaded job is placed under the view named by its FileName; this becomes
                    ' the selected view, which receives the new execution.
                    For Each CurrentJob In ASJobs

                        Dim viewexists As Boolean = False
                        For Each X In SchedulerVariables.ASJob.Views
                            ' An existing view with the same name, compared without regard to
                            ' case, is reused as it is, and its LegacyInfoView is not reloaded.
                            If X.View = CurrentJob.FileName Then
                                viewexists = True
                                SchedulerVariables.SelectedASView = X
                                Exit For
                            End If
                        Next
                        If Not viewexists Then
                            ' A new view is added to the list as checked, selected in the list,
                            ' and shown in the grid before its execution is built.
                            Dim CurrentView As New SchedulerView With {.View = CurrentJob.FileName}
                            SchedulerVariables.ASJob.Views.Add(CurrentView)
                            LstSchedulerViews.Items.Add(CurrentView.View, True)
                            LstSchedulerViews.SelectedItem = CurrentView.View
                            SchedulerVariables.SelectedASView = CurrentView
                            PropertyGridAll.SelectedObject = CurrentView
                            ' When the job's FileName is a file on disk, the view definition is
                            ' loaded from it; otherwise an empty ViewInfo is used, and the
                            ' execution then starts with that view info's parameters.
                            If File.Exists(CurrentJob.FileName) Then
                                SchedulerVariables.SelectedASView.LegacyInfoView = CustomView.LoadView(CurrentJob.FileName, False, True)
                            Else
                                SchedulerVariables.SelectedASView.LegacyInfoView = New ViewInfo
                            End If
                        End If


                        ' Copies the legacy connection, session and mail settings one to one into
                        ' the new execution.
                        Dim NewExecution As New SchedulerExecution With {
                                    .JobName = CurrentJob.JobName,
                                    .ConnectionProfileName = CurrentJob.ConnectionProfile,
                                    .SeparateSession = CurrentJob.SeparateInstance,
                                    .EmailOnFailure = CurrentJob.EmailOnFailure,
                                    .FailureEmailProfile = CurrentJob.EmailFailureProfile,
                                    .EmailOnSuccess = CurrentJob.EmailOnSuccess,
                                    .SuccessEmailProfile = CurrentJob.EmailProfile,
                                    .EmailAttachments = CurrentJob.EmailDelivery,
                                    .EmailAttachmentsProfile = CurrentJob.SelectedEmailProfile,
                                    .EmailTo = CurrentJob.MailTo,
                                    .EmailCC = CurrentJob.MailCC,
                                    .MailBody = CurrentJob.MailBody,
                                    .MailSubject = CurrentJob.MailSubject,
                                   .NoDataNoExport = CurrentJob.NoDataNoExport}

                        ' Each of the six output sections is set up the same way: a legacy flag
                        ' enables it, a date is added after the name unless the job overwrote its
                        ' files, all share one date format and the job's export location, and each
                        ' export format follows the job's format flags. File names are the job
                        ' name plus a suffix, so job "Sales" gives Sales_AdvDetail,
                        ' Sales_AdvSummary, Sales_AdvPivot, Sales_Chart, Sales_Gauge and Sales_FR.
                        NewExecution.Details.Enabled = CurrentJob.Details
                        ' When OverWrite is True, AddDateAfter is left at the default of a new
                        ' execution rather than set to False.
                        If Not CurrentJob.OverWrite Then NewExecution.Details.AddDateAfter = True
                        NewExecution.Details.DateFormat = "MMddyyy_HHmm"
                        NewExecution.Details.FileName = CurrentJob.JobName & "_AdvDetail"
                        NewExecution.Details.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.Details.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.Details.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.Details.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.Details.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.Details.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.Details.Text.Enabled = CurrentJob.AdvText
                        NewExecution.Details.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.Details.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.Details.HTML.Enabled = CurrentJob.AdvHTML

                        NewExecution.Summary.Enabled = CurrentJob.Summary
                        If Not CurrentJob.OverWrite Then NewExecution.Summary.AddDateAfter = True
                        NewExecution.Summary.DateFormat = "MMddyyy_HHmm"
                        NewExecution.Summary.FileName = CurrentJob.JobName & "_AdvSummary"
                        NewExecution.Summary.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.Summary.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.Summary.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.Summary.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.Summary.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.Summary.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.Summary.Text.Enabled = CurrentJob.AdvText
                        NewExecution.Summary.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.Summary.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.Summary.HTML.Enabled = CurrentJob.AdvHTML

                        ' The sections differ only in the legacy flag that enables them: Details,
                        ' Summary, AdvPivot, AdvChart, Gauge and FinishedReport.
                        NewExecution.Pivot.Enabled = CurrentJob.AdvPivot
                        If Not CurrentJob.OverWrite Then NewExecution.Pivot.AddDateAfter = True
                        NewExecution.Pivot.DateFormat = "MMddyyy_HHmm"
                        NewExecution.Pivot.FileName = CurrentJob.JobName & "_AdvPivot"
                        NewExecution.Pivot.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.Pivot.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.Pivot.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.Pivot.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.Pivot.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.Pivot.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.Pivot.Text.Enabled = CurrentJob.AdvText
                        NewExecution.Pivot.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.Pivot.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.Pivot.HTML.Enabled = CurrentJob.AdvHTML

                        NewExecution.Chart.Enabled = CurrentJob.AdvChart
                        If Not CurrentJob.OverWrite Then NewExecution.Chart.AddDateAfter = True
                        NewExecution.Chart.DateFormat = "MMddyyy_HHmm"
                        NewExecution.Chart.FileName = CurrentJob.JobName & "_Chart"
                        NewExecution.Chart.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.Chart.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.Chart.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.Chart.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.Chart.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.Chart.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.Chart.Text.Enabled = CurrentJob.AdvText
                        NewExecution.Chart.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.Chart.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.Chart.HTML.Enabled = CurrentJob.AdvHTML

                        NewExecution.Gauge.Enabled = CurrentJob.Gauge
                        If Not CurrentJob.OverWrite Then NewExecution.Gauge.AddDateAfter = True
                        NewExecution.Gauge.DateFormat = "MMddyyy_HHmm"
                        NewExecution.Gauge.FileName = CurrentJob.JobName & "_Gauge"
                        NewExecution.Gauge.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.Gauge.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.Gauge.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.Gauge.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.Gauge.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.Gauge.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.Gauge.Text.Enabled = CurrentJob.AdvText
                        NewExecution.Gauge.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.Gauge.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.Gauge.HTML.Enabled = CurrentJob.AdvHTML

                        NewExecution.FinishedReport.Enabled = CurrentJob.FinishedReport
                        If Not CurrentJob.OverWrite Then NewExecution.FinishedReport.AddDateAfter = True
                        NewExecution.FinishedReport.DateFormat = "MMddyyy_HHmm"
                        NewExecution.FinishedReport.FileName = CurrentJob.JobName & "_FR"
                        NewExecution.FinishedReport.ExportLocation = CurrentJob.ExportLocation
                        NewExecution.FinishedReport.PDF.Enabled = CurrentJob.AdvPDF
                        NewExecution.FinishedReport.CSV.Enabled = CurrentJob.AdvCSV
                        NewExecution.FinishedReport.XLS.Enabled = CurrentJob.AdvXLS
                        NewExecution.FinishedReport.XLSX.Enabled = CurrentJob.AdvXLSX
                        NewExecution.FinishedReport.Image.Enabled = CurrentJob.AdvPNG
                        NewExecution.FinishedReport.Text.Enabled = CurrentJob.AdvText
                        NewExecution.FinishedReport.Text.Options.Separator = CurrentJob.Delimiter
                        NewExecution.FinishedReport.RTF.Enabled = CurrentJob.AdvRTF
                        NewExecution.FinishedReport.HTML.Enabled = CurrentJob.AdvHTML
                        ' Only the finished report takes the legacy printer and print settings.
                        NewExecution.FinishedReport.Printer = CurrentJob.AdvPrinter
                        NewExecution.FinishedReport.EnablePrint = CurrentJob.AdvPrint


                        ' The execution starts with copies of the view's legacy parameters, so
                        ' that the legacy values below can be written into them without changing
                        ' the view's own parameters.
                        For Each TmpVP In SchedulerVariables.SelectedASView.LegacyInfoView.Parameters
                            NewExecution.Parameters.Add(TmpVP.Clone)
                        Next
                        For Each TmpParm In CurrentJob.LegacyParameters

                            ' A legacy entry is split on "!!" with empty parts dropped, and its
                            ' first part is ignored. For example "x!!Region!!North" gives name
                            ' Region and value North, and "x!!Region" gives name Region with an
                            ' empty value, so that parameter is cleared. "x!!!!Region" also gives
                            ' two parts, because the empty part between the markers is dropped.
                            Dim Tmpvalue = TmpParm.Split(New String() {"!!"}, StringSplitOptions.RemoveEmptyEntries)
                            Dim Tmpption As String = ""
                            Dim TmpValue2 As String = ""
                            Select Case Tmpvalue.Count
                                Case 2
                                    Tmpption = Tmpvalue(1)
                                Case 3
                                    Tmpption = Tmpvalue(1)
                                    TmpValue2 = Tmpvalue(2)
                            End Select

                            ' Only the first parameter whose name matches, without regard to case,
                            ' receives the value; an entry naming a parameter the view doesn't
                            ' have is ignored.
                            For Each tmpoption In NewExecution.Parameters
                                If tmpoption.Name = Tmpption Then
                                    tmpoption.Value = TmpValue2
                                    Exit For
                                End If
                            Next

                        Next
                        ' Each imported execution is listed as checked and shown in the grid, so
                        ' the grid ends on the last job imported.
                        SchedulerVariables.SelectedASView.Executions.Add(NewExecution)
                        LstExecutions.Items.Add(NewExecution.JobName, True)
                        PropertyGridAll.SelectedObject = NewExecution
                    Next
                Finally
                    ' The panel is closed even when loading or conversion throws, before the outer
                    ' Catch shows the error.
                    CloseProgressPanel(ProgressPanel)
                End Try

                ' After the import, the view list goes back to its first item, whichever view the
                ' last job was placed in.
                If LstSchedulerViews.Items.Count > 0 Then
                    LstSchedulerViews.SelectedIndex = 0
                End If
            End If

        Catch ex As Exception
            ' Any error, including a file that fails to load, is shown in a message box; jobs
            ' converted before the error stay in their views.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

#Region "Appointments"


    ''' <summary>
    ''' Exports the calendar when the scheduler is not using SQL, then logs the first changed
    ''' appointment.
    ''' </summary>
    Private Sub SchedulerDataStorage1_AppointmentsChanged(sender As Object, e As PersistentObjectsEventArgs) _
                Handles SchedulerDataStorage1.AppointmentsChanged
        If Not GlobalVars.VDMSettings.SchedulerUseSQL Then
            ' Only this handler skips the export when SingleExportCalendar is set; the delete and
            ' insert handlers export regardless of it.
            If Not GlobalVars.RunInfo.SingleExportCalendar Then SchedulerVariables.ExportCalendar()
        End If


        Try
            ' Only the first object of the event is logged. An empty list throws here, and the
            ' error entry is written instead.
            Dim Appointment = CType(e.Objects(0), Appointment)
            ' Recurring appointments add their recurrence ID to the text, for example "(DB)
            ' Changed Recurring Appointment, ID:<id>, Name:Backup, Total Appointments:5 (DB)".
            GlobalVars.WriteLog(ProcessID, "", String.Format("(DB) Changed {0}{1}, Name:{2}, Total Appointments:{3} (DB)", If(Appointment.IsRecurring, "Recurring Appointment", "Appointment"), If(Appointment.IsRecurring, ", ID:" & Appointment.RecurrenceInfo.Id.ToString, ""), Appointment.Subject, GetTotalAppointments()), False, "EditAppointmentFormShowing", "Info", 8055, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        Catch ex As Exception
            GlobalVars.WriteLog(ProcessID, "", "Error reading appointment during Changing", False, "AppointmentsChanged", "Info", 8056, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Exports the calendar when the scheduler is not using SQL, then logs the first deleted
    ''' appointment in the same format as the change handler.
    ''' </summary>
    Private Sub SchedulerDataStorage1_AppointmentsDeleted(sender As Object, e As PersistentObjectsEventArgs) _
                Handles SchedulerDataStorage1.AppointmentsDeleted

        ' The export runs before the logging Try, so a failure while reading the appointment for
        ' the log can't skip it.
        If Not GlobalVars.VDMSettings.SchedulerUseSQL Then SchedulerVariables.ExportCalendar()

        Try
            Dim Appointment = CType(e.Objects(0), Appointment)
            GlobalVars.WriteLog(ProcessID, "", String.Format("(DB) Deleted {0}{1}, Name:{2}, Total Appointments:{3} (DB)", If(Appointment.IsRecurring, "Recurring Appointment", "Appointment"), If(Appointment.IsRecurring, ", ID:" & Appointment.RecurrenceInfo.Id.ToString, ""), Appointment.Subject, GetTotalAppointments()), False, "EditAppointmentFormShowing", "Info", 8054, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        Catch ex As Exception
            GlobalVars.WriteLog(ProcessID, "", "Error reading appointment during deleting", False, "AppointmentsDeleted", "Info", 8053, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Gives the first inserted appointment an id built from its subject and the current time,
    ''' exports the calendar when the scheduler is not using SQL, and logs the insert.
    ''' </summary>
    Private Sub SchedulerDataStorage1_AppointmentsInserted(sender As Object, e As PersistentObjectsEventArgs) _
                Handles SchedulerDataStorage1.AppointmentsInserted

        If e.Objects.Count > 0 Then
            ' Only the first object in the event gets a new id; any others inserted in the same
            ' event keep theirs. The id is the subject with the time text from this format pattern
            ' appended.
            DirectCast(e.Objects(0), IIdProvider).SetId((CType(e.Objects(0), Appointment).Subject & Now.ToString("yyyyMMddhhssmmSSS")))

        End If
        If Not GlobalVars.VDMSettings.SchedulerUseSQL Then SchedulerVariables.ExportCalendar()


        Try
            ' As in the other handlers, an empty object list or unreadable appointment only writes
            ' the error entry.
            Dim Appointment = CType(e.Objects(0), Appointment)
            GlobalVars.WriteLog(ProcessID, "", String.Format("(DB) Inserted {0}{1}, Name:{2}, Total Appointments:{3} (DB)", If(Appointment.IsRecurring, "Recurring Appointment", "Appointment"), If(Appointment.IsRecurring, ", ID:" & Appointment.RecurrenceInfo.Id.ToString, ""), Appointment.Subject, GetTotalAppointments()), False, "EditAppointmentFormShowing", "Info", 8057, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        Catch ex As Exception
            GlobalVars.WriteLog(ProcessID, "", "Error reading appointment during inserting", False, "AppointmentsInserted", "Info", 8058, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

    End Sub


#End Region


End Class
