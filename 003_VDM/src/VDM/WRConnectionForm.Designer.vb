Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRConnectionForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TxtConnectionString = New DevExpress.XtraEditors.TextEdit()
        Me.BtnCreateConnectionString = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl10 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtWRLicenseKey = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl11 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtCompanyID = New DevExpress.XtraEditors.TextEdit()
        Me.GrpConnectionString = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl15 = New DevExpress.XtraEditors.LabelControl()
        Me.GrpOktaSettings = New DevExpress.XtraEditors.GroupControl()
        Me.TxtEncryptedOktaAPIToken = New DevExpress.XtraEditors.TextEdit()
        Me.TxtOktaAPIToken = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl14 = New DevExpress.XtraEditors.LabelControl()
        Me.BtnCreateOktaStrings = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtEncryptedOktaClientSecret = New DevExpress.XtraEditors.TextEdit()
        Me.TxtClientSecret = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl13 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtEncryptedOktaClientID = New DevExpress.XtraEditors.TextEdit()
        Me.TxtOktaClientID = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl12 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtEncryptedOktaDomain = New DevExpress.XtraEditors.TextEdit()
        Me.TxtOktaDomain = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.TabPageEncryptWRConnectionString = New DevExpress.XtraTab.XtraTabPage()
        Me.TabPageEncrypWROktaSettings = New DevExpress.XtraTab.XtraTabPage()
        Me.TabPageEncryptWRCAISettings = New DevExpress.XtraTab.XtraTabPage()
        Me.GroupControl2 = New DevExpress.XtraEditors.GroupControl()
        Me.BtnCreateCAIAEncryptionKeys = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtCAIClientSecretOut = New DevExpress.XtraEditors.TextEdit()
        Me.TxtCAIClientSecretIN = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl17 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtCAIClientIDOut = New DevExpress.XtraEditors.TextEdit()
        Me.TxtCAIClientIDIN = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl18 = New DevExpress.XtraEditors.LabelControl()
        Me.TxtWRConnectionString = New DevExpress.XtraEditors.TextEdit()
        CType(Me.TxtConnectionString.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtWRLicenseKey.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCompanyID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GrpConnectionString, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpConnectionString.SuspendLayout()
        CType(Me.GrpOktaSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpOktaSettings.SuspendLayout()
        CType(Me.TxtEncryptedOktaAPIToken.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtOktaAPIToken.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtEncryptedOktaClientSecret.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtClientSecret.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtEncryptedOktaClientID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtOktaClientID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtEncryptedOktaDomain.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtOktaDomain.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.TabPageEncryptWRConnectionString.SuspendLayout()
        Me.TabPageEncrypWROktaSettings.SuspendLayout()
        Me.TabPageEncryptWRCAISettings.SuspendLayout()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl2.SuspendLayout()
        CType(Me.TxtCAIClientSecretOut.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCAIClientSecretIN.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCAIClientIDOut.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtCAIClientIDIN.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtWRConnectionString.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TxtConnectionString
        '
        Me.TxtConnectionString.Location = New System.Drawing.Point(14, 112)
        Me.TxtConnectionString.Name = "TxtConnectionString"
        Me.TxtConnectionString.Size = New System.Drawing.Size(434, 20)
        Me.TxtConnectionString.TabIndex = 10
        '
        'BtnCreateConnectionString
        '
        Me.BtnCreateConnectionString.Location = New System.Drawing.Point(14, 83)
        Me.BtnCreateConnectionString.Name = "BtnCreateConnectionString"
        Me.BtnCreateConnectionString.Size = New System.Drawing.Size(434, 23)
        Me.BtnCreateConnectionString.TabIndex = 9
        Me.BtnCreateConnectionString.Text = "Create Connection String"
        '
        'LabelControl10
        '
        Me.LabelControl10.Location = New System.Drawing.Point(160, 32)
        Me.LabelControl10.Name = "LabelControl10"
        Me.LabelControl10.Size = New System.Drawing.Size(122, 13)
        Me.LabelControl10.TabIndex = 37
        Me.LabelControl10.Text = "Workroom License Key"
        '
        'TxtWRLicenseKey
        '
        Me.TxtWRLicenseKey.Location = New System.Drawing.Point(160, 51)
        Me.TxtWRLicenseKey.Name = "TxtWRLicenseKey"
        Me.TxtWRLicenseKey.Size = New System.Drawing.Size(288, 20)
        Me.TxtWRLicenseKey.TabIndex = 1
        '
        'LabelControl11
        '
        Me.LabelControl11.Location = New System.Drawing.Point(19, 32)
        Me.LabelControl11.Name = "LabelControl11"
        Me.LabelControl11.Size = New System.Drawing.Size(59, 13)
        Me.LabelControl11.TabIndex = 35
        Me.LabelControl11.Text = "Company ID"
        '
        'TxtCompanyID
        '
        Me.TxtCompanyID.Location = New System.Drawing.Point(19, 51)
        Me.TxtCompanyID.Name = "TxtCompanyID"
        Me.TxtCompanyID.Size = New System.Drawing.Size(124, 20)
        Me.TxtCompanyID.TabIndex = 0
        '
        'GrpConnectionString
        '
        Me.GrpConnectionString.Controls.Add(Me.TxtWRConnectionString)
        Me.GrpConnectionString.Controls.Add(Me.LabelControl15)
        Me.GrpConnectionString.Controls.Add(Me.BtnCreateConnectionString)
        Me.GrpConnectionString.Controls.Add(Me.TxtConnectionString)
        Me.GrpConnectionString.Location = New System.Drawing.Point(11, 14)
        Me.GrpConnectionString.Name = "GrpConnectionString"
        Me.GrpConnectionString.Size = New System.Drawing.Size(465, 150)
        Me.GrpConnectionString.TabIndex = 1
        Me.GrpConnectionString.Text = "Workroom DB Connection"
        '
        'LabelControl15
        '
        Me.LabelControl15.Location = New System.Drawing.Point(14, 26)
        Me.LabelControl15.Name = "LabelControl15"
        Me.LabelControl15.Size = New System.Drawing.Size(81, 13)
        Me.LabelControl15.TabIndex = 29
        Me.LabelControl15.Text = "Connection String"
        '
        'GrpOktaSettings
        '
        Me.GrpOktaSettings.Controls.Add(Me.TxtEncryptedOktaAPIToken)
        Me.GrpOktaSettings.Controls.Add(Me.TxtOktaAPIToken)
        Me.GrpOktaSettings.Controls.Add(Me.LabelControl14)
        Me.GrpOktaSettings.Controls.Add(Me.BtnCreateOktaStrings)
        Me.GrpOktaSettings.Controls.Add(Me.TxtEncryptedOktaClientSecret)
        Me.GrpOktaSettings.Controls.Add(Me.TxtClientSecret)
        Me.GrpOktaSettings.Controls.Add(Me.LabelControl13)
        Me.GrpOktaSettings.Controls.Add(Me.TxtEncryptedOktaClientID)
        Me.GrpOktaSettings.Controls.Add(Me.TxtOktaClientID)
        Me.GrpOktaSettings.Controls.Add(Me.LabelControl12)
        Me.GrpOktaSettings.Controls.Add(Me.TxtEncryptedOktaDomain)
        Me.GrpOktaSettings.Controls.Add(Me.TxtOktaDomain)
        Me.GrpOktaSettings.Controls.Add(Me.LabelControl1)
        Me.GrpOktaSettings.Location = New System.Drawing.Point(11, 14)
        Me.GrpOktaSettings.Name = "GrpOktaSettings"
        Me.GrpOktaSettings.Size = New System.Drawing.Size(465, 374)
        Me.GrpOktaSettings.TabIndex = 2
        Me.GrpOktaSettings.Text = "Okta Settings"
        '
        'TxtEncryptedOktaAPIToken
        '
        Me.TxtEncryptedOktaAPIToken.Location = New System.Drawing.Point(14, 302)
        Me.TxtEncryptedOktaAPIToken.Name = "TxtEncryptedOktaAPIToken"
        Me.TxtEncryptedOktaAPIToken.Size = New System.Drawing.Size(434, 20)
        Me.TxtEncryptedOktaAPIToken.TabIndex = 7
        '
        'TxtOktaAPIToken
        '
        Me.TxtOktaAPIToken.Location = New System.Drawing.Point(14, 276)
        Me.TxtOktaAPIToken.Name = "TxtOktaAPIToken"
        Me.TxtOktaAPIToken.Size = New System.Drawing.Size(434, 20)
        Me.TxtOktaAPIToken.TabIndex = 6
        '
        'LabelControl14
        '
        Me.LabelControl14.Location = New System.Drawing.Point(14, 257)
        Me.LabelControl14.Name = "LabelControl14"
        Me.LabelControl14.Size = New System.Drawing.Size(46, 13)
        Me.LabelControl14.TabIndex = 35
        Me.LabelControl14.Text = "API Token"
        '
        'BtnCreateOktaStrings
        '
        Me.BtnCreateOktaStrings.Location = New System.Drawing.Point(14, 332)
        Me.BtnCreateOktaStrings.Name = "BtnCreateOktaStrings"
        Me.BtnCreateOktaStrings.Size = New System.Drawing.Size(434, 23)
        Me.BtnCreateOktaStrings.TabIndex = 8
        Me.BtnCreateOktaStrings.Text = "Create Okta Encrypted Strings"
        '
        'TxtEncryptedOktaClientSecret
        '
        Me.TxtEncryptedOktaClientSecret.Location = New System.Drawing.Point(14, 229)
        Me.TxtEncryptedOktaClientSecret.Name = "TxtEncryptedOktaClientSecret"
        Me.TxtEncryptedOktaClientSecret.Size = New System.Drawing.Size(434, 20)
        Me.TxtEncryptedOktaClientSecret.TabIndex = 5
        '
        'TxtClientSecret
        '
        Me.TxtClientSecret.Location = New System.Drawing.Point(14, 203)
        Me.TxtClientSecret.Name = "TxtClientSecret"
        Me.TxtClientSecret.Size = New System.Drawing.Size(434, 20)
        Me.TxtClientSecret.TabIndex = 4
        '
        'LabelControl13
        '
        Me.LabelControl13.Location = New System.Drawing.Point(14, 184)
        Me.LabelControl13.Name = "LabelControl13"
        Me.LabelControl13.Size = New System.Drawing.Size(61, 13)
        Me.LabelControl13.TabIndex = 23
        Me.LabelControl13.Text = "Client Secret"
        '
        'TxtEncryptedOktaClientID
        '
        Me.TxtEncryptedOktaClientID.Location = New System.Drawing.Point(14, 153)
        Me.TxtEncryptedOktaClientID.Name = "TxtEncryptedOktaClientID"
        Me.TxtEncryptedOktaClientID.Size = New System.Drawing.Size(434, 20)
        Me.TxtEncryptedOktaClientID.TabIndex = 3
        '
        'TxtOktaClientID
        '
        Me.TxtOktaClientID.Location = New System.Drawing.Point(14, 127)
        Me.TxtOktaClientID.Name = "TxtOktaClientID"
        Me.TxtOktaClientID.Size = New System.Drawing.Size(434, 20)
        Me.TxtOktaClientID.TabIndex = 2
        '
        'LabelControl12
        '
        Me.LabelControl12.Location = New System.Drawing.Point(14, 108)
        Me.LabelControl12.Name = "LabelControl12"
        Me.LabelControl12.Size = New System.Drawing.Size(41, 13)
        Me.LabelControl12.TabIndex = 20
        Me.LabelControl12.Text = "Client ID"
        '
        'TxtEncryptedOktaDomain
        '
        Me.TxtEncryptedOktaDomain.Location = New System.Drawing.Point(14, 81)
        Me.TxtEncryptedOktaDomain.Name = "TxtEncryptedOktaDomain"
        Me.TxtEncryptedOktaDomain.Size = New System.Drawing.Size(434, 20)
        Me.TxtEncryptedOktaDomain.TabIndex = 1
        '
        'TxtOktaDomain
        '
        Me.TxtOktaDomain.Location = New System.Drawing.Point(14, 55)
        Me.TxtOktaDomain.Name = "TxtOktaDomain"
        Me.TxtOktaDomain.Size = New System.Drawing.Size(434, 20)
        Me.TxtOktaDomain.TabIndex = 0
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(14, 36)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(35, 13)
        Me.LabelControl1.TabIndex = 17
        Me.LabelControl1.Text = "Domain"
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.TxtCompanyID)
        Me.GroupControl1.Controls.Add(Me.TxtWRLicenseKey)
        Me.GroupControl1.Controls.Add(Me.LabelControl11)
        Me.GroupControl1.Controls.Add(Me.LabelControl10)
        Me.GroupControl1.Location = New System.Drawing.Point(12, 2)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(465, 78)
        Me.GroupControl1.TabIndex = 0
        Me.GroupControl1.Text = "Workroom License"
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.XtraTabControl1.Location = New System.Drawing.Point(0, 89)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.SelectedTabPage = Me.TabPageEncryptWRConnectionString
        Me.XtraTabControl1.Size = New System.Drawing.Size(489, 427)
        Me.XtraTabControl1.TabIndex = 30
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.TabPageEncryptWRConnectionString, Me.TabPageEncrypWROktaSettings, Me.TabPageEncryptWRCAISettings})
        '
        'TabPageEncryptWRConnectionString
        '
        Me.TabPageEncryptWRConnectionString.Controls.Add(Me.GrpConnectionString)
        Me.TabPageEncryptWRConnectionString.Name = "TabPageEncryptWRConnectionString"
        Me.TabPageEncryptWRConnectionString.Size = New System.Drawing.Size(487, 404)
        Me.TabPageEncryptWRConnectionString.Text = "Workroom DB Connection"
        '
        'TabPageEncrypWROktaSettings
        '
        Me.TabPageEncrypWROktaSettings.Controls.Add(Me.GrpOktaSettings)
        Me.TabPageEncrypWROktaSettings.Name = "TabPageEncrypWROktaSettings"
        Me.TabPageEncrypWROktaSettings.Size = New System.Drawing.Size(487, 404)
        Me.TabPageEncrypWROktaSettings.Text = "Okta Settings"
        '
        'TabPageEncryptWRCAISettings
        '
        Me.TabPageEncryptWRCAISettings.Controls.Add(Me.GroupControl2)
        Me.TabPageEncryptWRCAISettings.Name = "TabPageEncryptWRCAISettings"
        Me.TabPageEncryptWRCAISettings.Size = New System.Drawing.Size(487, 404)
        Me.TabPageEncryptWRCAISettings.Text = "CAIA Authentication and Authorization"
        '
        'GroupControl2
        '
        Me.GroupControl2.Controls.Add(Me.BtnCreateCAIAEncryptionKeys)
        Me.GroupControl2.Controls.Add(Me.TxtCAIClientSecretOut)
        Me.GroupControl2.Controls.Add(Me.TxtCAIClientSecretIN)
        Me.GroupControl2.Controls.Add(Me.LabelControl17)
        Me.GroupControl2.Controls.Add(Me.TxtCAIClientIDOut)
        Me.GroupControl2.Controls.Add(Me.TxtCAIClientIDIN)
        Me.GroupControl2.Controls.Add(Me.LabelControl18)
        Me.GroupControl2.Location = New System.Drawing.Point(11, 14)
        Me.GroupControl2.Name = "GroupControl2"
        Me.GroupControl2.Size = New System.Drawing.Size(465, 212)
        Me.GroupControl2.TabIndex = 3
        Me.GroupControl2.Text = "CAIA Authentication and Authorization"
        '
        'BtnCreateCAIAEncryptionKeys
        '
        Me.BtnCreateCAIAEncryptionKeys.Location = New System.Drawing.Point(14, 174)
        Me.BtnCreateCAIAEncryptionKeys.Name = "BtnCreateCAIAEncryptionKeys"
        Me.BtnCreateCAIAEncryptionKeys.Size = New System.Drawing.Size(434, 23)
        Me.BtnCreateCAIAEncryptionKeys.TabIndex = 8
        Me.BtnCreateCAIAEncryptionKeys.Text = "Create Encrypted Strings"
        '
        'TxtCAIClientSecretOut
        '
        Me.TxtCAIClientSecretOut.Location = New System.Drawing.Point(14, 148)
        Me.TxtCAIClientSecretOut.Name = "TxtCAIClientSecretOut"
        Me.TxtCAIClientSecretOut.Size = New System.Drawing.Size(434, 20)
        Me.TxtCAIClientSecretOut.TabIndex = 5
        '
        'TxtCAIClientSecretIN
        '
        Me.TxtCAIClientSecretIN.Location = New System.Drawing.Point(14, 122)
        Me.TxtCAIClientSecretIN.Name = "TxtCAIClientSecretIN"
        Me.TxtCAIClientSecretIN.Size = New System.Drawing.Size(434, 20)
        Me.TxtCAIClientSecretIN.TabIndex = 4
        '
        'LabelControl17
        '
        Me.LabelControl17.Location = New System.Drawing.Point(14, 103)
        Me.LabelControl17.Name = "LabelControl17"
        Me.LabelControl17.Size = New System.Drawing.Size(61, 13)
        Me.LabelControl17.TabIndex = 23
        Me.LabelControl17.Text = "Client Secret"
        '
        'TxtCAIClientIDOut
        '
        Me.TxtCAIClientIDOut.Location = New System.Drawing.Point(14, 72)
        Me.TxtCAIClientIDOut.Name = "TxtCAIClientIDOut"
        Me.TxtCAIClientIDOut.Size = New System.Drawing.Size(434, 20)
        Me.TxtCAIClientIDOut.TabIndex = 3
        '
        'TxtCAIClientIDIN
        '
        Me.TxtCAIClientIDIN.Location = New System.Drawing.Point(14, 46)
        Me.TxtCAIClientIDIN.Name = "TxtCAIClientIDIN"
        Me.TxtCAIClientIDIN.Size = New System.Drawing.Size(434, 20)
        Me.TxtCAIClientIDIN.TabIndex = 2
        '
        'LabelControl18
        '
        Me.LabelControl18.Location = New System.Drawing.Point(14, 27)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Size = New System.Drawing.Size(41, 13)
        Me.LabelControl18.TabIndex = 20
        Me.LabelControl18.Text = "Client ID"
        '
        'TxtWRConnectionString
        '
        Me.TxtWRConnectionString.Location = New System.Drawing.Point(14, 45)
        Me.TxtWRConnectionString.Name = "TxtWRConnectionString"
        Me.TxtWRConnectionString.Size = New System.Drawing.Size(434, 20)
        Me.TxtWRConnectionString.TabIndex = 30
        '
        'WRConnectionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(489, 516)
        Me.Controls.Add(Me.XtraTabControl1)
        Me.Controls.Add(Me.GroupControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "WRConnectionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Encrypt Workroom Database Connection String"
        CType(Me.TxtConnectionString.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtWRLicenseKey.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCompanyID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GrpConnectionString, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpConnectionString.ResumeLayout(False)
        Me.GrpConnectionString.PerformLayout()
        CType(Me.GrpOktaSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpOktaSettings.ResumeLayout(False)
        Me.GrpOktaSettings.PerformLayout()
        CType(Me.TxtEncryptedOktaAPIToken.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtOktaAPIToken.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtEncryptedOktaClientSecret.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtClientSecret.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtEncryptedOktaClientID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtOktaClientID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtEncryptedOktaDomain.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtOktaDomain.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        Me.GroupControl1.PerformLayout()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.TabPageEncryptWRConnectionString.ResumeLayout(False)
        Me.TabPageEncrypWROktaSettings.ResumeLayout(False)
        Me.TabPageEncryptWRCAISettings.ResumeLayout(False)
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl2.ResumeLayout(False)
        Me.GroupControl2.PerformLayout()
        CType(Me.TxtCAIClientSecretOut.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCAIClientSecretIN.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCAIClientIDOut.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCAIClientIDIN.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtWRConnectionString.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TxtConnectionString As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnCreateConnectionString As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtWRLicenseKey As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCompanyID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents GrpConnectionString As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GrpOktaSettings As DevExpress.XtraEditors.GroupControl
    Friend WithEvents BtnCreateOktaStrings As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtEncryptedOktaClientSecret As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtClientSecret As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtEncryptedOktaClientID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtOktaClientID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtEncryptedOktaDomain As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtOktaDomain As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtEncryptedOktaAPIToken As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtOktaAPIToken As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageEncryptWRConnectionString As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageEncrypWROktaSettings As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageEncryptWRCAISettings As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents GroupControl2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents BtnCreateCAIAEncryptionKeys As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtCAIClientSecretOut As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtCAIClientSecretIN As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCAIClientIDOut As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtCAIClientIDIN As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtWRConnectionString As DevExpress.XtraEditors.TextEdit
End Class
End Namespace
