' Fills the about dialog's icon, labels, logo and title from the running assembly's information
' when the form loads, picking branding by application product name; OK closes it. Option Compare
' Text makes the Select Case string matches case-insensitive.
Option Compare Text

Public NotInheritable Class AboutBox1

    Private Sub AboutBox1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set the title of the form.
        Select Case Application.ProductName
            ' Both named products get the same icon and logo; only the product label and window
            ' title differ between them.
            Case "Ontario Reports™"
                Icon = AppResources.zaldatro_blue_white_Y37_icon
                LabelProductName.Text = "Ontario Reports™"
                LabelVersion.Text = $"Version {My.Application.Info.Version.ToString()}"
                LabelCopyright.Text = My.Application.Info.Copyright
                LabelCompanyName.Text = My.Application.Info.CompanyName
                TextBoxDescription.Text = My.Application.Info.Description
                LogoPictureBox.Image = AppResources.Zaldatro_About
                Text = $"About {"Ontario Reports™"}"
            Case "Analytics"
                Icon = AppResources.zaldatro_blue_white_Y37_icon
                LabelProductName.Text = "Analytics"
                LabelVersion.Text = $"Version {My.Application.Info.Version.ToString()}"
                LabelCopyright.Text = My.Application.Info.Copyright
                LabelCompanyName.Text = My.Application.Info.CompanyName
                TextBoxDescription.Text = My.Application.Info.Description
                LogoPictureBox.Image = AppResources.Zaldatro_About
                Text = $"About {"Analytics"}"
            ' Any other product name shows the assembly's product name but always titles the
            ' window "About VDM", and leaves the logo picture unchanged.
            Case Else
                Icon = AppResources.VDMv7
                LabelProductName.Text = My.Application.Info.ProductName
                LabelVersion.Text = $"Version {My.Application.Info.Version.ToString()}"
                LabelCopyright.Text = My.Application.Info.Copyright
                LabelCompanyName.Text = My.Application.Info.CompanyName
                TextBoxDescription.Text = My.Application.Info.Description
                Text = $"About {"VDM"}"
        End Select

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
