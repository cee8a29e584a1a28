' A drop-down property editor for a list of scheduler executions. One SchedulerExecutionForm is
' created with the editor and reused on every edit. GetEditControl loads it with new entries that
' copy only each item's JobName, into both Values and OriginalList. GetEditedValue hands back the
' form's Values, and a click on the form closes the drop-down.
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraPivotGrid.Data
Imports System.ComponentModel.Design.ObjectSelectorEditor

Public Class ExecutionsListBoxPropertyEditor
    Inherits PropertyEditorBase

    Private WithEvents MyListBox As SchedulerExecutionForm

    Public Sub New()
        MyListBox = New SchedulerExecutionForm()
    End Sub

    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Try
            ' Both lists are replaced on each call, so entries from an earlier edit on the reused
            ' form do not carry over.
            MyListBox.Values = New List(Of SchedulerExecution)
            MyListBox.OriginalList = New List(Of SchedulerExecution)
            ' CurrentValue is late-bound. If it is Nothing or lacks Count or JobName, the
            ' exception is swallowed, the lists stay empty or partly filled, and the form is still
            ' returned.
            For index As Integer = 0 To CurrentValue.Count - 1
                MyListBox.Values.Add(New SchedulerExecution() With {.JobName = CurrentValue(index).JobName})
                MyListBox.OriginalList.Add(New SchedulerExecution() With {.JobName = CurrentValue(index).JobName})
            Next
        Catch ex As Exception
        End Try

        Return MyListBox
    End Function

    Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Return CType(EditControl, SchedulerExecutionForm).Values
    End Function

    Private Sub MyTreeView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyListBox.Click
        CloseDropDownWindow()
    End Sub
End Class
