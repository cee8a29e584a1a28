''' <summary>
''' Turns plaintext settings typed into the form into encrypted strings, one button per group: a
''' connection string, four Okta values and two client credentials. Every handler builds the key by
''' joining the company ID text directly before the license key text, then writes each result into
''' its matching output box.
''' </summary>
Public Class WRConnectionForm
    Private Sub BtnCreateConnectionString_Click(sender As Object, e As EventArgs) Handles BtnCreateConnectionString.Click
        Dim C As String = AES.AES_Encrypt(TxtWRConnectionString.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
        TxtConnectionString.Text = C
    End Sub

    Private Sub BtnCreateOktaStrings_Click(sender As Object, e As EventArgs) Handles BtnCreateOktaStrings.Click
        Try
            TxtEncryptedOktaDomain.Text = AES.AES_Encrypt(TxtOktaDomain.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
            TxtEncryptedOktaClientID.Text = AES.AES_Encrypt(TxtOktaClientID.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
            TxtEncryptedOktaClientSecret.Text = AES.AES_Encrypt(TxtClientSecret.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
            TxtEncryptedOktaAPIToken.Text = AES.AES_Encrypt(TxtOktaAPIToken.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
        Catch ex As Exception
            ' Clearing all four boxes on any failure stops a partly finished set from being
            ' mistaken for a complete one.
            TxtEncryptedOktaDomain.Text = String.Empty
            TxtEncryptedOktaClientID.Text = String.Empty
            TxtEncryptedOktaClientSecret.Text = String.Empty
            TxtEncryptedOktaAPIToken.Text = String.Empty
            MessageBox.Show(ex.Message, "Okta Strings", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub BtnCreateCAIAEncryptionKeys_Click(sender As Object, e As EventArgs) Handles BtnCreateCAIAEncryptionKeys.Click
        ' Unlike the Okta handler, nothing here catches an exception, so a failure on the second
        ' call leaves the first box already filled.
        TxtCAIClientIDOut.Text = AES.AES_Encrypt(TxtCAIClientIDIN.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
        TxtCAIClientSecretOut.Text = AES.AES_Encrypt(TxtCAIClientSecretIN.Text, TxtCompanyID.Text & TxtWRLicenseKey.Text)
    End Sub
End Class
