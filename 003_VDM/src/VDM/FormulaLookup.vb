' Sets the form's window icon from the running product name when it loads, calls GotoSheet with
' the form's own name, and closes the form when a formula in the list is double-clicked.
Option Compare Text
Namespace VDM
Public Class FormulaLookup
    Private Sub FormulaLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            ' This case has no body, so for this product name the form keeps its design-time icon.
            Case "QDMService_TortoiseSVN_Standard_GARDATOR_DI"
            Case "QDMService_TortoiseSVN_Standard_GARDATOR_DI_OLD"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select
        GotoSheet("", Me.Name)
    End Sub

    Private Sub lstFormulas_DoubleClick(sender As Object, e As EventArgs) Handles lstFormulas.DoubleClick
        Me.Close()
    End Sub
End Class
End Namespace
