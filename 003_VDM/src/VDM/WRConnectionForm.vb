' Encrypts settings typed into the form with VDM.SysDBA.Security.EncryptThis, keyed by company ID
' text plus license key text; each button handler reads its input boxes and writes results into
' matching output boxes.
Imports System.Windows
Namespace VDM
Public Class WRConnectionForm

    Private Sub BtnCreateConnectionString_Click(sender As System.Object, e As System.EventArgs) Handles BtnCreateConnectionString.Click
        ' The key is plain string concatenation, so company ID "42" with license key "ABC" gives
        ' "42ABC"; changing either box changes the key.
        Dim MyConnectionString As String = VDM.SysDBA.Security.EncryptThis(TxtWRConnectionString.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
        TxtConnectionString.Text = MyConnectionString
    End Sub

    Private Sub BtnCreateOktaStrings_Click(sender As System.Object, e As System.EventArgs) Handles BtnCreateOktaStrings.Click

        ' If one encryption throws, boxes set before it keep their new values, later ones keep
        ' their old text, and nothing is shown.
        Try
            TxtEncryptedOktaDomain.Text = VDM.SysDBA.Security.EncryptThis(TxtOktaDomain.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
            TxtEncryptedOktaClientID.Text = VDM.SysDBA.Security.EncryptThis(TxtOktaClientID.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
            TxtEncryptedOktaClientSecret.Text = VDM.SysDBA.Security.EncryptThis(TxtClientSecret.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
            TxtEncryptedOktaAPIToken.Text = VDM.SysDBA.Security.EncryptThis(TxtOktaAPIToken.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub CreateCAIAEncryptionKeys_Click(sender As System.Object, e As System.EventArgs) Handles BtnCreateCAIAEncryptionKeys.Click
        ' Uses the same key as the other handlers, but an exception here is not caught within this
        ' method.
        TxtCAIClientIDOut.Text = VDM.SysDBA.Security.EncryptThis(TxtCAIClientIDIN.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
        TxtCAIClientSecretOut.Text = VDM.SysDBA.Security.EncryptThis(TxtCAIClientSecretIN.Text, TxtCompanyID.Text + TxtWRLicenseKey.Text)
    End Sub
End Class
End Namespace
