' Edits an ordered list of scheduler executions through a list box and a property grid. Values and
' the list box items are kept in step by index, so every add, remove and move changes both at the
' same position. Selecting an entry binds its object to the grid, and grid edits write back into
' the list box text. Callers fill Values (and OriginalList) before the form loads, and read Values
' afterwards.
Imports DevExpress.XtraVerticalGrid.Events

Namespace PELLANIA
Public Class SchedulerExecutionForm
    Public Values As New List(Of SchedulerExecution)
    Public OriginalList As New List(Of SchedulerExecution)
    ''' <summary>
    ''' Starts at count plus one and counts upward until no existing JobName matches. For example,
    ''' with two entries named Execution_3 and X, it tries 3, finds it taken, and returns
    ''' Execution_4.
    ''' </summary>
    Private Function GetUniqueJobName() As String
        Dim n As Integer = Values.Count + 1
        While Values.Exists(Function(v) v.JobName = "Execution_" & n)
            n += 1
        End While
        Return "Execution_" & n
    End Function
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        ' The name starts from the count and skips any name already in use.
        Dim NewJobName As String = GetUniqueJobName()
        ' New executions are tied to the shared view but not added to its Executions, unlike the
        ' wizard path below.
        Values.Add(New SchedulerExecution With {.JobName = NewJobName, .View = GridViewExportPrint.View})
        LstValues.Items.Add(NewJobName)
    End Sub
    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case True
                    Case Else
                        ' Values is changed first while SelectedIndex still points at the entry,
                        ' then the same index is removed from the list box.
                        Values.RemoveAt(LstValues.SelectedIndex)
                        LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnUp_Click(sender As Object, e As EventArgs) Handles BtnUp.Click
        Try
            ' Index 0 is excluded because there is no row above it.
            If LstValues.SelectedIndex > 0 Then
                Select Case True
                    Case Else
                        Dim Value = Values(LstValues.SelectedIndex)
                        ' The target index is captured before anything is removed, so later steps
                        ' don't depend on the selection after items shift.
                        Dim newIndex = LstValues.SelectedIndex - 1

                        Values.RemoveAt(LstValues.SelectedIndex)
                        ' For index 2, the item is removed and reinserted at 1, swapping it with
                        ' the row above.
                        Values.Insert(newIndex, Value)

                        Dim ValueText = LstValues.Items.Item(LstValues.SelectedIndex)
                        LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                        LstValues.Items.Insert(newIndex, ValueText)

                        ' Reselecting the moved row keeps the grid showing the same object.
                        LstValues.SelectedIndex = newIndex
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnDown_Click(sender As Object, e As EventArgs) Handles BtnDown.Click
        Try
            ' The last row is excluded because there is nothing below it.
            If LstValues.SelectedIndex >= 0 AndAlso LstValues.SelectedIndex < LstValues.Items.Count - 1 Then

                Select Case True
                    Case Else
                        Dim Value = Values(LstValues.SelectedIndex)
                        Dim newIndex = LstValues.SelectedIndex + 1

                        Values.RemoveAt(LstValues.SelectedIndex)
                        ' Inserting at index plus one into the shortened list places the item
                        ' after its old neighbour, e.g. index 1 of 3 goes to the end.
                        Values.Insert(newIndex, Value)

                        Dim ValueText = LstValues.Items.Item(LstValues.SelectedIndex)
                        LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                        LstValues.Items.Insert(newIndex, ValueText)

                        LstValues.SelectedIndex = newIndex
                End Select
            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Close()
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Values is pointed at OriginalList as a whole, so callers reading Values get that list
        ' object.
        Values = OriginalList
    End Sub
    Private Sub SandbagSectorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LstValues.Items.Clear()
        ' Rows are added in Values order so list box indexes match Values indexes.
        For i As Integer = 0 To Values.Count - 1
            Dim New_ID = LstValues.Items.Add(Values(i).JobName)
        Next
    End Sub
    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case True
                    Case Else
                        ' The grid edits the object held in Values directly, so changes need no
                        ' copy back.
                        PropertyGridExecutions.SelectedObject = Values(LstValues.SelectedIndex)
                        Dim AllAttributes = PropertyGridExecutions.BrowsableAttributes
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub PropertyGridExecutions_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridExecutions.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                Select Case True
                    Case Else
                        ' A grid edit may rename the job, so the row text is reread from the
                        ' object.
                        Dim jobname = Values(LstValues.SelectedIndex).JobName
                        LstValues.Items(LstValues.SelectedIndex) = jobname
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnCopyExecution_Click(sender As Object, e As EventArgs) Handles BtnCopyExecution.Click
        If LstValues.SelectedIndex < 0 Then
            Exit Sub
        End If
        Dim NewJobName As String = GetUniqueJobName()
        Dim CopiedSchedulerExecution = Values(LstValues.SelectedIndex).Clone
        ' The clone gets a fresh name so names stay distinct, and it is appended at the end of
        ' both lists.
        CopiedSchedulerExecution.JobName = NewJobName
        Values.Add(CopiedSchedulerExecution)
        Dim New_ID = LstValues.Items.Add(NewJobName)
    End Sub
    Private Sub BtnAddExecutionViaWizard_Click(sender As Object, e As EventArgs) Handles BtnAddExecutionViaWizard.Click
        Dim SchedulerWizardForm As New SchedulerWizard
        SchedulerWizardForm.ASJob = New SchedulerExecution
        Dim form_result As DialogResult = SchedulerWizardForm.ShowDialog()
        ' Only a result other than Cancel adds the job; a cancelled wizard adds nothing.
        If form_result = DialogResult.Cancel Then
        Else
            SchedulerWizardForm.ASJob.View = GridViewExportPrint.View
            ' The wizard's job is added to the view's Executions as well as to Values.
            GridViewExportPrint.View.Executions.Add(SchedulerWizardForm.ASJob)
            Values.Add(SchedulerWizardForm.ASJob)
            Dim New_ID = LstValues.Items.Add(SchedulerWizardForm.ASJob.JobName)
        End If
        SchedulerWizardForm.Dispose()
        SchedulerWizardForm = Nothing
        GC.Collect()
    End Sub
End Class
End Namespace
