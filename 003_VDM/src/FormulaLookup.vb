' Sets the form icon from the product name on load, requests formulas for this form through
' ClientSideFormulas, and closes when a formula is double-clicked.
Option Compare Text

Public Class FormulaLookup
    Private Sub FormulaLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            ' Option Compare Text makes these matches case-insensitive; this product keeps the
            ' designer icon.
            Case "Ontario Reports™"
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select

        ClientSideFormulas.GetFormulas("", "FormulaLookup")
    End Sub

    Private Sub lstFormulas_DoubleClick(sender As Object, e As EventArgs) Handles lstFormulas.DoubleClick
        Me.Close()
    End Sub
End Class
