' Provides a property-grid drop-down editor for query text. The current value is loaded into one
' reused DynamicQueryForm, a click on that form closes the drop-down, and the form's Query is
' returned as the edited value.
Option Compare Text

Namespace VDM
Public Class DynamicQueryPropertyEditor
    Inherits PropertyEditorBase

    WithEvents DQ As New DynamicQueryForm

    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Try
            DQ.Query = CurrentValue
            DQ.OriginalQuery = CurrentValue
            ' Option Compare Text makes these name checks case-insensitive. Any other property
            ' name leaves the form's caption as it was.
            If PropertyName = "DefaultValue" Then
                DQ.Text = "DefaultValue"
            ElseIf PropertyName = "Value" Then
                DQ.Text = "Value"
            End If
        Catch ex As Exception

        End Try
        Return DQ
    End Function

    Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Dim Val As DynamicQueryForm = EditControl
        Return Val.Query
    End Function

    Private Sub DQ_Click(sender As Object, e As EventArgs) Handles DQ.Click
        CloseDropDownWindow()
    End Sub
End Class
End Namespace
