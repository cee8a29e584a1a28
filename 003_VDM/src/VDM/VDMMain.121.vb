' Part of the main ribbon form that manages scheduler executions. The bulk-creation button opens a
' wizard over a copy of the dictionary's binding table. BulkExecutionCreation then clones the
' wizard's template job once per table row, replacing each setting whose text names a column with
' that row's value. Each clone is added to the current scheduler view and to the executions list.
' The other handlers keep the view list, execution list and property grid in step, refreshing the
' scheduler list view after changes. Option Compare Text makes the string comparisons below, such
' as grid row names and job names, case-insensitive.
Option Compare Text

Imports DevExpress.XtraReports.UI
Imports System.Runtime.InteropServices
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnBulkExecutionCreation_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBulkExecutionCreation.ItemClick
        ' With an empty binding table the button does nothing, so the wizard never sees a source
        ' without rows.
        If ucDictionary.BindingTable.Rows.Count > 0 Then
            Dim newWizInstance As New SchedulerWizardbulk
            newWizInstance.ASJob = New SchedulerExecution
            newWizInstance.ASJob.View = GetCurrentContextSchedulerView.View
            ' The wizard works on a copy, so column changes it makes do not reach the dictionary's
            ' bound table.
            newWizInstance.SourceTable = ucDictionary.BindingTable.Copy
            Dim result As System.Windows.Forms.DialogResult = newWizInstance.ShowDialog
            ' Only Cancel skips creation; any other dialog result builds the jobs from the
            ' wizard's template and table.
            If result = System.Windows.Forms.DialogResult.Cancel Then
            Else
                'use data in datatable to create multiple listEntries
                BulkExecutionCreation(newWizInstance.ASJob, newWizInstance.SourceTable)
                LoadSchedulerListview()
            End If
            ' The wizard is disposed whether or not jobs were created.
            newWizInstance.Dispose()
            newWizInstance = Nothing
            GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Each template setting holds either literal text or a column name. With JobName "Region" and
    ''' a Region column holding "North" and "South", two jobs are made, named North and South. A
    ''' setting whose text matches no column is copied unchanged to every job.
    ''' </summary>
    Private Sub BulkExecutionCreation(ByVal BasicTemplate As SchedulerExecution, datatable As DataTable)
        Try
            For Each row As DataRow In datatable.Rows
                Dim newJob As SchedulerExecution = BasicTemplate.Clone
                ' The check reads the clone's value, which still holds the template text, so each
                ' row starts from the unmodified template.
                If FieldExists(newJob.JobName, datatable) Then newJob.JobName = row.Item(datatable.Columns.Item(newJob.JobName).Ordinal)
                If FieldExists(newJob.ConnectionProfileName, datatable) Then newJob.ConnectionProfileName = row.Item(datatable.Columns.Item(newJob.ConnectionProfileName).Ordinal)
                If FieldExists(newJob.Details.FileName, datatable) Then newJob.Details.FileName = row.Item(datatable.Columns.Item(newJob.Details.FileName).Ordinal)
                If FieldExists(newJob.Details.ExportLocation, datatable) Then newJob.Details.ExportLocation = row.Item(datatable.Columns.Item(newJob.Details.ExportLocation).Ordinal)
                If FieldExists(newJob.CombinedExport.FileName, datatable) Then newJob.CombinedExport.FileName = row.Item(datatable.Columns.Item(newJob.CombinedExport.FileName).Ordinal)
                If FieldExists(newJob.CombinedExport.ExportLocation, datatable) Then newJob.CombinedExport.ExportLocation = row.Item(datatable.Columns.Item(newJob.CombinedExport.ExportLocation).Ordinal)
                If FieldExists(newJob.EmailCC, datatable) Then newJob.EmailCC = row.Item(datatable.Columns.Item(newJob.EmailCC).Ordinal)
                If FieldExists(newJob.EmailTo, datatable) Then newJob.EmailTo = row.Item(datatable.Columns.Item(newJob.EmailTo).Ordinal)
                If FieldExists(newJob.MailSubject, datatable) Then newJob.MailSubject = row.Item(datatable.Columns.Item(newJob.MailSubject).Ordinal)
                If FieldExists(newJob.Summary.FileName, datatable) Then newJob.Summary.FileName = row.Item(datatable.Columns.Item(newJob.Summary.FileName).Ordinal)
                If FieldExists(newJob.Summary.ExportLocation, datatable) Then newJob.Summary.ExportLocation = row.Item(datatable.Columns.Item(newJob.Summary.ExportLocation).Ordinal)
                If FieldExists(newJob.Pivot.FileName, datatable) Then newJob.Pivot.FileName = row.Item(datatable.Columns.Item(newJob.Pivot.FileName).Ordinal)
                If FieldExists(newJob.Pivot.ExportLocation, datatable) Then newJob.Pivot.ExportLocation = row.Item(datatable.Columns.Item(newJob.Pivot.ExportLocation).Ordinal)
                If FieldExists(newJob.Chart.FileName, datatable) Then newJob.Chart.FileName = row.Item(datatable.Columns.Item(newJob.Chart.FileName).Ordinal)
                If FieldExists(newJob.Chart.ExportLocation, datatable) Then newJob.Chart.ExportLocation = row.Item(datatable.Columns.Item(newJob.Chart.ExportLocation).Ordinal)
                If FieldExists(newJob.Gauge.FileName, datatable) Then newJob.Gauge.FileName = row.Item(datatable.Columns.Item(newJob.Gauge.FileName).Ordinal)
                If FieldExists(newJob.Gauge.ExportLocation, datatable) Then newJob.Gauge.ExportLocation = row.Item(datatable.Columns.Item(newJob.Gauge.ExportLocation).Ordinal)
                If FieldExists(newJob.FinishedReport.FileName, datatable) Then newJob.FinishedReport.FileName = row.Item(datatable.Columns.Item(newJob.FinishedReport.FileName).Ordinal)
                If FieldExists(newJob.FinishedReport.ExportLocation, datatable) Then newJob.FinishedReport.ExportLocation = row.Item(datatable.Columns.Item(newJob.FinishedReport.ExportLocation).Ordinal)
                'Build View parameter
                For Each parameter As ViewParameter In newJob.Parameters
                    ' A parameter is matched after removing its ObjectIdentifier from its Value.
                    ' If Value is that identifier followed by "Region" and the table has a Region
                    ' column, the parameter takes the row's Region value.
                    If FieldExists(parameter.Value.Replace(parameter.ObjectIdentifier, ""), datatable) Then parameter.Value = row.Item(datatable.Columns.Item(parameter.Value.Replace(parameter.ObjectIdentifier, "")).Ordinal)
                Next
                ' Each job goes into the current view's executions and is shown checked in the
                ' list under its final JobName.
                GetCurrentContextSchedulerView.Executions.Add(newJob)
                Me.LstExecutions.Items.Add(newJob.JobName, True)
            Next
        Catch ex As Exception
            ' An exception ends the loop, but jobs already added for earlier rows stay in the view
            ' and list. The error is only logged.
            AddLogEntry(LogFile, "", VDM64Str(408076) + ex.Message, False, "", VDM64Str(1749), logAction.Failed, ucDictionary.ReturnConnection(ucDictionary.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for a non-Nothing name that is a column of the table. Otherwise it falls
    ''' through and returns False, the default Boolean.
    ''' </summary>
    Private Function FieldExists(ByVal fieldname As String, datatable As DataTable) As Boolean
        If Not fieldname Is Nothing Then
            If datatable.Columns.Contains(fieldname) Then
                Return True
            End If
        End If
    End Function


    Private Sub LstSchedulerViews_ItemCheck(sender As System.Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstSchedulerViews.ItemCheck
        Try
            ' Converting e.State to Boolean treats Unchecked (0) as False and any other state as
            ' True. Failures here are silently ignored.
            GetCurrentContextSchedulerView.Enabled = CBool(e.State)
            LoadSchedulerListview()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PropertyGridAll_CellValueChanged(sender As System.Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridAll.CellValueChanged
        ' The edited grid row's name decides which list entry follows the new value. Each branch
        ' renames the currently selected item.
        If e.Row.Name = "ExecutionName" Then
            LstExecutions.Items(LstExecutions.SelectedIndex).Value = e.Value
        End If
        If e.Row.Name = "ViewName" Then
            LstSchedulerViews.Items(LstSchedulerViews.SelectedIndex).Value = e.Value
            ' Renaming a view also rewrites the View name stored on each of its executions.
            For Each item In GetCurrentContextSchedulerView.Executions
                item.View = CType(e.Value, String)
            Next
        End If
        If e.Row.Name = "IncludeInJobEmail" Then
            Try
                ' The new flag is copied to every other selected execution, matched by JobName to
                ' the first execution with that name. The focused item is skipped.
                For Each item As DevExpress.XtraEditors.Controls.CheckedListBoxItem In LstExecutions.SelectedItems
                    Dim execname As String = item.Value.ToString
                    If LstExecutions.Items(LstExecutions.SelectedIndex).Value.ToString = execname Then Continue For
                    For i As Integer = 0 To GetCurrentContextSchedulerView.Executions.Count - 1
                        If execname = GetCurrentContextSchedulerView.Executions.Item(i).JobName Then
                            GetCurrentContextSchedulerView.Executions.Item(i).IncludeInJobEmail = e.Value
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception
            End Try
        End If
        ' The list view refreshes after every cell change, including rows not handled above.
        LoadSchedulerListview()
    End Sub

End Class
End Namespace
