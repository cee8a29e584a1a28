' On load, prepares the wizard's job, creating one bound to the selected view unless an existing
' job is being edited, then styles navigation buttons and scales prompt fonts; editor fonts grow
' with screen height scale.
Option Compare Text

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub SchedulerWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If EditJob = True Then
            Prep()
        Else
            ' Only a new job gets a fresh SchedulerExecution; when editing, Prep works on the
            ' existing ASJob.
            ASJob = New SchedulerExecution
            ASJob.View = SchedulerVariables.SelectedASView.View
            Prep()
        End If
        ApplyWizardNavigationButtonStyling()
        ApplyPromptFontScaling()
    End Sub
    Private Function GetScaledParameterFont(Optional large As Boolean = False) As Font
        Dim fontIncrease As Single

        ' Thresholds step the increase: heightscale 1.5 gives +0.5pt, or +1pt when large; below
        ' 1.25 nothing changes.
        If GlobalVars.heightscale >= 1.75 Then
            fontIncrease = If(large, 2, 1.5)
        ElseIf GlobalVars.heightscale >= 1.25 Then
            fontIncrease = If(large, 1, 0.5)
        Else
            fontIncrease = 0
        End If

        ' With no increase the form's own font is returned instead of a new Font.
        If fontIncrease = 0 Then Return Me.Font
        Return New Font(Me.Font.FontFamily, Me.Font.Size + fontIncrease, Me.Font.Style)
    End Function

    Private Sub ApplyParameterEditorFont(editor As DevExpress.XtraEditors.BaseEdit, Optional large As Boolean = False)
        Dim paramFont = GetScaledParameterFont(large)
        ' DevExpress applies an appearance font only when UseFont is true.
        editor.Properties.Appearance.Options.UseFont = True
        editor.Properties.Appearance.Font = paramFont
    End Sub
End Class
