' A drop-down property editor hosting a SchedulerExecutionForm. GetEditControl loads the current
' executions into it as copies holding only JobName, GetEditedValue returns the form's Values
' list, and a click on the form closes the drop-down.
Namespace VDM
Public Class ExecutionsListBoxPropertyEditor
    Inherits PropertyEditorBase

    Private WithEvents MyListBox As New SchedulerExecutionForm

    Protected Overrides Function GetEditControl(PropertyName As String, CurrentValue As Object) As System.Windows.Forms.Control
        Try
            'Set the properties here
            MyListBox.Values = New List(Of SchedulerExecution)
            MyListBox.OriginalList = New List(Of SchedulerExecution)
            ' CurrentValue is late-bound, so Count and indexing are resolved at run time; any
            ' failure, such as Nothing, is swallowed and leaves the lists empty or partly filled.
            For i As Integer = 0 To CurrentValue.Count - 1
                MyListBox.Values.Add(New SchedulerExecution With {.JobName = CurrentValue(i).JobName})
                MyListBox.OriginalList.Add(New SchedulerExecution With {.JobName = CurrentValue(i).JobName})
            Next
        Catch ex As Exception
        End Try

        ' The same form instance is returned on every edit; the lists are reset above each time.
        Return MyListBox
    End Function

    Protected Overrides Function GetEditedValue(EditControl As System.Windows.Forms.Control, PropertyName As String, OldValue As Object) As Object
        Dim FormC As SchedulerExecutionForm = EditControl
        Return FormC.Values
    End Function

    Private Sub MyListBox_Click(sender As Object, e As EventArgs) Handles MyListBox.Click
        CloseDropDownWindow()
    End Sub
End Class
End Namespace
