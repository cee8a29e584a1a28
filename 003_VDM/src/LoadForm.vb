' Shows a wait screen whose image and progress bar colours depend on the application's product
' name, set when the form loads. Option Compare Text makes the Select Case string matches ignore
' letter case. Both named products get the same image, clipped rather than scaled, and the same
' bar colour.
Option Compare Text

Imports DevExpress.XtraEditors.Repository

Public Class LoadForm
    Private Sub DocumentViewerLoad_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "Elreria Reports™"
                PictureEdit1.Image = AppResources.Zaldatro_Wait_Form
                PictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Clip
                ' Start and end colours are set to the same value, so the bar fills with one solid
                ' colour instead of a gradient.
                CType(ProgressBarControl1.Properties, RepositoryItemBaseProgressBar).StartColor = Color.FromArgb(2, 105, 180)
                CType(ProgressBarControl1.Properties, RepositoryItemBaseProgressBar).EndColor = Color.FromArgb(2, 105, 180)
            Case "Analytics"
                PictureEdit1.Image = AppResources.Zaldatro_Wait_Form
                PictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Clip
                CType(ProgressBarControl1.Properties, RepositoryItemBaseProgressBar).StartColor = Color.FromArgb(2, 105, 180)
                CType(ProgressBarControl1.Properties, RepositoryItemBaseProgressBar).EndColor = Color.FromArgb(2, 105, 180)
            ' Any other product name swaps only the image, so size mode and bar colours keep their
            ' designer values.
            Case Else
                PictureEdit1.Image = AppResources.norvavel_logo_large
        End Select

    End Sub
End Class
