''' <summary>
''' Edits a list of scheduler executions, keeping Values and the LstValues list box in step so that
''' the same index names the same execution in both. Each add, remove and move changes both
''' collections at the same position. Selecting an entry shows that execution in the property grid,
''' and editing a cell copies its JobName back into the list box. Values must be filled before the
''' form loads, because the load handler builds the list box from it.
''' </summary>
Public Class SchedulerExecutionForm

    ''' <summary>
    ''' Read by the caller after the form closes; each entry's index matches its row in LstValues.
    ''' </summary>
    Public Values As New List(Of SchedulerExecution)
    ''' <summary>
    ''' Cancel points Values at this list by reference, so its contents are not copied.
    ''' </summary>
    Public OriginalList As New List(Of SchedulerExecution)

    ' With three runs this gives "Execution4", or the next number no run's name has.
    Private Function NewExecutionName() As String
        ' Starting at Count + 1 skips the usual names, and the loop handles names that were
        ' renamed or left behind by removals.
        Dim n = Values.Count + 1
        While Values.Exists(Function(v) v.JobName = "Execution" & n)
            n += 1
        End While
        Return "Execution" & n
    End Function

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Dim ExecutionName = NewExecutionName()
        Values.Add(New SchedulerExecution With {.JobName = ExecutionName, .View = SchedulerVariables.SelectedASView.View})
        LstValues.Items.Add(ExecutionName)
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Values is changed first, while SelectedIndex still points at the entry; removing
                ' the list box item can shift or clear the selection.
                Values.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnUp_Click(sender As Object, e As EventArgs) Handles BtnUp.Click
        Try
            ' The first entry (index 0) has nowhere to move up to.
            If LstValues.SelectedIndex > 0 Then
                Dim X = Values(LstValues.SelectedIndex)
                Dim NewIndex = LstValues.SelectedIndex - 1
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(NewIndex, X)
                ' Only Values has changed so far, so SelectedIndex still points at the old list
                ' box row.
                Dim Y = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(NewIndex, Y)
                ' Reselecting keeps the moved entry selected for repeated clicks and raises
                ' SelectedIndexChanged, which refreshes the grid.
                LstValues.SelectedIndex = NewIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDown_Click(sender As Object, e As EventArgs) Handles BtnDown.Click
        Try
            ' The last entry cannot move down.
            If LstValues.SelectedIndex >= 0 AndAlso LstValues.SelectedIndex < LstValues.Items.Count - 1 Then
                Dim X = Values(LstValues.SelectedIndex)
                Dim NewIndex = LstValues.SelectedIndex + 1
                Values.RemoveAt(LstValues.SelectedIndex)
                ' For [A,B,C] with A selected, removing gives [B,C] and inserting at 1 gives
                ' [B,A,C].
                Values.Insert(NewIndex, X)
                Dim Y = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(NewIndex, Y)
                LstValues.SelectedIndex = NewIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' This only swaps the reference; the form stays open and the list box is not rebuilt.
        Values = OriginalList
    End Sub

    Private Sub VDMValuesList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LstValues.Items.Clear()
        For i = 0 To Values.Count - 1
            LstValues.Items.Add(Values(i).JobName)
        Next
    End Sub

    Private Sub LstValues_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' The grid edits this execution in place, so changes land directly in Values.
                PropertyGridExecutions.SelectedObject = Values(LstValues.SelectedIndex)
                Dim bAtts = PropertyGridExecutions.BrowsableAttributes
            Else

            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub PropertyGridExecutions_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridExecutions.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Keeps the displayed name current after a JobName edit in the grid.
                LstValues.Items.Item(LstValues.SelectedIndex) = Values(LstValues.SelectedIndex).JobName
            Else

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnCopyExecution_Click(sender As Object, e As EventArgs) Handles BtnCopyExecution.Click
        If LstValues.SelectedIndex < 0 Then Exit Sub
        Dim ExecutionName = NewExecutionName()
        ' The copy gets a fresh name and is added at the end of the list.
        Dim NewExecution = Values(LstValues.SelectedIndex).Clone
        NewExecution.JobName = ExecutionName
        Values.Add(NewExecution)
        LstValues.Items.Add(ExecutionName)
    End Sub

    Private Sub BtnAddExecutionViaWizard_Click(sender As Object, e As EventArgs) Handles BtnAddExecutionViaWizard.Click
        Dim Frm = New SchedulerWizard
        Frm.ASJob = New SchedulerExecution
        ' Any result other than Cancel keeps the wizard's job, which keeps the name the wizard
        ' gave it.
        If Frm.ShowDialog <> DialogResult.Cancel Then
            Frm.ASJob.View = SchedulerVariables.SelectedASView.View
            ' Unlike the other add paths, this one also stores the job in the selected view's
            ' Executions.
            SchedulerVariables.SelectedASView.Executions.Add(Frm.ASJob)
            Values.Add(Frm.ASJob)
            LstValues.Items.Add(Frm.ASJob.JobName)
        End If

        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        Frm.Dispose()
        Frm = Nothing
        GC.Collect()

    End Sub
End Class
