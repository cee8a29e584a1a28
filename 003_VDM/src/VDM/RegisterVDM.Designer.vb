Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RegisterVDM
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RegisterVDM))
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.Label1 = New DevExpress.XtraEditors.LabelControl()
        Me.PanelMain = New DevExpress.XtraEditors.PanelControl()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.cmbVDMVersion = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.grpUser = New DevExpress.XtraEditors.GroupControl()
        Me.cmbCountry = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.btnRegister = New DevExpress.XtraEditors.SimpleButton()
        Me.lblEmail = New DevExpress.XtraEditors.LabelControl()
        Me.txtEmail = New DevExpress.XtraEditors.TextEdit()
        Me.txtPrimaryPhone = New DevExpress.XtraEditors.TextEdit()
        Me.lblPrimaryPhone = New DevExpress.XtraEditors.LabelControl()
        Me.grpPCInformation = New DevExpress.XtraEditors.GroupControl()
        Me.lblCurrentUSer = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl9 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl8 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl7 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.lblOperatingSystem = New DevExpress.XtraEditors.LabelControl()
        Me.lblVersion = New DevExpress.XtraEditors.LabelControl()
        Me.lblDomain = New DevExpress.XtraEditors.LabelControl()
        Me.lblPCName = New DevExpress.XtraEditors.LabelControl()
        Me.lblLastName = New DevExpress.XtraEditors.LabelControl()
        Me.txtLastName = New DevExpress.XtraEditors.TextEdit()
        Me.txtFirstName = New DevExpress.XtraEditors.TextEdit()
        Me.lblFirstName = New DevExpress.XtraEditors.LabelControl()
        Me.grpCompany = New DevExpress.XtraEditors.GroupControl()
        Me.txtLicenseKey = New DevExpress.XtraEditors.TextEdit()
        Me.lblKey = New DevExpress.XtraEditors.LabelControl()
        Me.txtCompanyPassword = New DevExpress.XtraEditors.TextEdit()
        Me.lblCompanyPassword = New DevExpress.XtraEditors.LabelControl()
        Me.lblCompanyID = New DevExpress.XtraEditors.LabelControl()
        Me.txtCompanyID = New DevExpress.XtraEditors.TextEdit()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelMain.SuspendLayout()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.cmbVDMVersion.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpUser.SuspendLayout()
        CType(Me.cmbCountry.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtEmail.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPrimaryPhone.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpPCInformation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPCInformation.SuspendLayout()
        CType(Me.txtLastName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFirstName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpCompany, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCompany.SuspendLayout()
        CType(Me.txtLicenseKey.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCompanyPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCompanyID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.LogoPictureBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.LogoPictureBox.ErrorImage = Nothing
        Me.LogoPictureBox.Image = CType(resources.GetObject("LogoPictureBox.Image"), System.Drawing.Image)
        Me.LogoPictureBox.Location = New System.Drawing.Point(2, 2)
        Me.LogoPictureBox.Name = "LogoPictureBox"
        Me.LogoPictureBox.Size = New System.Drawing.Size(521, 184)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoPictureBox.TabIndex = 3
        Me.LogoPictureBox.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(49, 192)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(429, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Contact Numbers: 1.555.010.0100 (USA & Canada) | 1.555.010.0101  (Mexico) | 1.555" &
    ".010.0102 (Europe, Asia & Africa) | 1.555.010.0103 (Latin America & Caribbean) "
        '
        'PanelMain
        '
        Me.PanelMain.Controls.Add(Me.GroupControl1)
        Me.PanelMain.Controls.Add(Me.grpUser)
        Me.PanelMain.Controls.Add(Me.grpCompany)
        Me.PanelMain.Controls.Add(Me.LogoPictureBox)
        Me.PanelMain.Controls.Add(Me.Label1)
        Me.PanelMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelMain.Location = New System.Drawing.Point(0, 0)
        Me.PanelMain.Name = "PanelMain"
        Me.PanelMain.Size = New System.Drawing.Size(525, 602)
        Me.PanelMain.TabIndex = 7
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.cmbVDMVersion)
        Me.GroupControl1.Location = New System.Drawing.Point(7, 211)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(512, 50)
        Me.GroupControl1.TabIndex = 0
        Me.GroupControl1.Text = "Select VDM Version"
        '
        'cmbVDMVersion
        '
        Me.cmbVDMVersion.Location = New System.Drawing.Point(72, 24)
        Me.cmbVDMVersion.Name = "cmbVDMVersion"
        Me.cmbVDMVersion.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbVDMVersion.Properties.Items.AddRange(New Object() {"EXPRESS", "VIEW ONLY", "DEVELOPER"})
        Me.cmbVDMVersion.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbVDMVersion.Size = New System.Drawing.Size(383, 20)
        Me.cmbVDMVersion.TabIndex = 0
        '
        'grpUser
        '
        Me.grpUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpUser.Controls.Add(Me.cmbCountry)
        Me.grpUser.Controls.Add(Me.LabelControl1)
        Me.grpUser.Controls.Add(Me.btnRegister)
        Me.grpUser.Controls.Add(Me.lblEmail)
        Me.grpUser.Controls.Add(Me.txtEmail)
        Me.grpUser.Controls.Add(Me.txtPrimaryPhone)
        Me.grpUser.Controls.Add(Me.lblPrimaryPhone)
        Me.grpUser.Controls.Add(Me.grpPCInformation)
        Me.grpUser.Controls.Add(Me.lblLastName)
        Me.grpUser.Controls.Add(Me.txtLastName)
        Me.grpUser.Controls.Add(Me.txtFirstName)
        Me.grpUser.Controls.Add(Me.lblFirstName)
        Me.grpUser.Location = New System.Drawing.Point(7, 364)
        Me.grpUser.Name = "grpUser"
        Me.grpUser.Size = New System.Drawing.Size(512, 233)
        Me.grpUser.TabIndex = 2
        Me.grpUser.Text = "Personal Information"
        '
        'cmbCountry
        '
        Me.cmbCountry.Location = New System.Drawing.Point(72, 129)
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbCountry.Properties.Items.AddRange(New Object() {"AFGHANISTAN", "ALBANIA", "ALGERIA", "ANDORRA", "ANGOLA", "ANTIGUA & BARBUDA", "ARGENTINA", "ARMENIA", "AUSTRALIA", "AUSTRIA", "AZERBAIJAN", "BAHAMAS", "BAHRAIN", "BANGLADESH", "BARBADOS", "BELARUS", "BELGIUM", "BELIZE", "BENIN", "BHUTAN", "BOLIVIA", "BOSNIA & HERZEGOVINA", "BOTSWANA", "BRAZIL", "BRUNEI DARUSSALAM", "BULGARIA", "BURKINA FASO", "BURUNDI", "CABO VERDE", "CAMBODIA", "CAMEROON", "CANADA", "CENTRAL AFRICAN REPUBLIC", "CHAD", "CHILE", "CHINA", "COLOMBIA", "COMOROS", "CONGO", "CONGO, DEMOCRATIC REPUBLIC OF THE", "COSTA RICA", "COTE D'IVOIRE", "CROATIA", "CUBA", "CYPRUS", "CZECH REPUBLIC", "DENMARK", "DJIBOUTI", "DOMINICA", "DOMINICAN REPUBLIC", "ECUADOR", "EGYPT", "EL SALVADOR", "EQUATORIAL GUINEA", "ERITREA", "ESTONIA", "ESWATINI", "ETHIOPIA", "FIJI", "FINLAND", "FRANCE", "GABON", "GAMBIA", "GEORGIA", "GERMANY", "GHANA", "GREECE", "GRENADA", "GUATEMALA", "GUINEA", "GUINEA-BISSAU", "GUYANA", "HAITI", "HONDURAS", "HUNGARY", "ICELAND", "INDIA", "INDONESIA", "IRAN", "IRAQ", "IRELAND", "ISRAEL", "ITALY", "JAMAICA", "JAPAN", "JORDAN", "KAZAKHSTAN", "KENYA", "KIRIBATI", "KOREA, NORTH", "KOREA, SOUTH", "KOSOVO", "KUWAIT", "KYRGYZSTAN", "LAOS", "LATVIA", "LEBANON", "LESOTHO", "LIBERIA", "LIBYA", "LIECHTENSTEIN", "LITHUANIA", "LUXEMBOURG", "MADAGASCAR", "MALAWI", "MALAYSIA", "MALDIVES", "MALI", "MALTA", "MARSHALL ISLANDS", "MAURITANIA", "MAURITIUS", "MEXICO", "MICRONESIA", "MOLDOVA", "MONACO", "MONGOLIA", "MONTENEGRO", "MOROCCO", "MOZAMBIQUE", "MYANMAR (BURMA)", "NAMIBIA", "NAURU", "NEPAL", "NETHERLANDS", "NEW ZEALAND", "NICARAGUA", "NIGER", "NIGERIA", "NORTH MACEDONIA (FYROM)", "NORWAY", "OMAN", "PAKISTAN", "PALAU", "PALESTINE OCCUPIED TERRITORY", "PANAMA", "PAPUA NEW GUINEA", "PARAGUAY", "PERU", "PHILIPPINES", "POLAND", "PORTUGAL", "QATAR", "ROMANIA", "RUSSIA", "RWANDA", "SAINT KITTS & NEVIS", "SAINT LUCIA", "SAINT VINCENT AND THE GRENADINES", "SAMOA", "SAN MARINO", "SAO TOME AND PRINCIPE", "SAUDI ARABIA", "SENEGAL", "SERBIA", "SEYCHELLES", "SIERRA LEONE", "SINGAPORE", "SLOVAKIA", "SLOVENIA", "SOLOMON ISLANDS", "SOMALIA", "SOUTH AFRICA", "SOUTH SUDAN", "SPAIN", "SRI LANKA", "SUDAN", "SURINAME", "SWEDEN", "SWITZERLAND", "SYRIA", "TAIWAN", "TAJIKISTAN", "TANZANIA", "THAILAND", "TIMOR-LESTE", "TOGO", "TONGA", "TRINIDAD & TOBAGO", "TUNISIA", "TURKEY", "TURKMENISTAN", "TUVALU", "UGANDA", "UKRAINE", "UNITED ARAB EMIRATES", "UNITED KINGDOM", "USA", "URUGUAY", "UZBEKISTAN", "VANUATU", "VATICAN CITY (HOLY SEE)", "VENEZUELA", "VIETNAM", "YEMEN", "ZAMBIA", "ZIMBABWE"})
        Me.cmbCountry.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbCountry.Size = New System.Drawing.Size(188, 20)
        Me.cmbCountry.TabIndex = 4
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(27, 136)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(39, 13)
        Me.LabelControl1.TabIndex = 24
        Me.LabelControl1.Text = "Country*"
        '
        'btnRegister
        '
        Me.btnRegister.Appearance.Font = New System.Drawing.Font("Tahoma", 16.0!)
        Me.btnRegister.Appearance.Options.UseFont = True
        Me.btnRegister.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnRegister.Location = New System.Drawing.Point(2, 194)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(508, 37)
        Me.btnRegister.TabIndex = 5
        Me.btnRegister.Text = "Register"
        '
        'lblEmail
        '
        Me.lblEmail.Location = New System.Drawing.Point(42, 32)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(24, 13)
        Me.lblEmail.TabIndex = 22
        Me.lblEmail.Text = "Email*"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(72, 25)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(188, 20)
        Me.txtEmail.TabIndex = 0
        '
        'txtPrimaryPhone
        '
        Me.txtPrimaryPhone.Location = New System.Drawing.Point(72, 103)
        Me.txtPrimaryPhone.Name = "txtPrimaryPhone"
        Me.txtPrimaryPhone.Size = New System.Drawing.Size(188, 20)
        Me.txtPrimaryPhone.TabIndex = 3
        '
        'lblPrimaryPhone
        '
        Me.lblPrimaryPhone.Location = New System.Drawing.Point(11, 110)
        Me.lblPrimaryPhone.Name = "lblPrimaryPhone"
        Me.lblPrimaryPhone.Size = New System.Drawing.Size(55, 13)
        Me.lblPrimaryPhone.TabIndex = 17
        Me.lblPrimaryPhone.Text = "hone Number"
        '
        'grpPCInformation
        '
        Me.grpPCInformation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpPCInformation.Controls.Add(Me.lblCurrentUSer)
        Me.grpPCInformation.Controls.Add(Me.LabelControl9)
        Me.grpPCInformation.Controls.Add(Me.LabelControl8)
        Me.grpPCInformation.Controls.Add(Me.LabelControl7)
        Me.grpPCInformation.Controls.Add(Me.LabelControl6)
        Me.grpPCInformation.Controls.Add(Me.LabelControl5)
        Me.grpPCInformation.Controls.Add(Me.lblOperatingSystem)
        Me.grpPCInformation.Controls.Add(Me.lblVersion)
        Me.grpPCInformation.Controls.Add(Me.lblDomain)
        Me.grpPCInformation.Controls.Add(Me.lblPCName)
        Me.grpPCInformation.Location = New System.Drawing.Point(266, 24)
        Me.grpPCInformation.Name = "grpPCInformation"
        Me.grpPCInformation.Size = New System.Drawing.Size(239, 164)
        Me.grpPCInformation.TabIndex = 16
        Me.grpPCInformation.Text = "PC Information"
        '
        'lblCurrentUSer
        '
        Me.lblCurrentUSer.Location = New System.Drawing.Point(101, 109)
        Me.lblCurrentUSer.Name = "lblCurrentUSer"
        Me.lblCurrentUSer.Size = New System.Drawing.Size(22, 13)
        Me.lblCurrentUSer.TabIndex = 9
        Me.lblCurrentUSer.Text = "User"
        '
        'LabelControl9
        '
        Me.LabelControl9.Location = New System.Drawing.Point(22, 109)
        Me.LabelControl9.Name = "LabelControl9"
        Me.LabelControl9.Size = New System.Drawing.Size(72, 13)
        Me.LabelControl9.TabIndex = 8
        Me.LabelControl9.Text = "Current User:"
        '
        'LabelControl8
        '
        Me.LabelControl8.Location = New System.Drawing.Point(24, 135)
        Me.LabelControl8.Name = "LabelControl8"
        Me.LabelControl8.Size = New System.Drawing.Size(70, 13)
        Me.LabelControl8.TabIndex = 7
        Me.LabelControl8.Text = "Operating OS:"
        '
        'LabelControl7
        '
        Me.LabelControl7.Location = New System.Drawing.Point(49, 83)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Size = New System.Drawing.Size(42, 13)
        Me.LabelControl7.TabIndex = 6
        Me.LabelControl7.Text = "Version:"
        '
        'LabelControl6
        '
        Me.LabelControl6.Location = New System.Drawing.Point(49, 57)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(45, 13)
        Me.LabelControl6.TabIndex = 5
        Me.LabelControl6.Text = "Domain:"
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(26, 33)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(68, 13)
        Me.LabelControl5.TabIndex = 4
        Me.LabelControl5.Text = "Computer Name:"
        '
        'lblOperatingSystem
        '
        Me.lblOperatingSystem.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblOperatingSystem.Location = New System.Drawing.Point(101, 135)
        Me.lblOperatingSystem.Name = "lblOperatingSystem"
        Me.lblOperatingSystem.Size = New System.Drawing.Size(127, 13)
        Me.lblOperatingSystem.TabIndex = 3
        Me.lblOperatingSystem.Text = "Windows 10 Professional 64"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(101, 83)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(35, 13)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "Version"
        '
        'lblDomain
        '
        Me.lblDomain.Location = New System.Drawing.Point(101, 57)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(35, 13)
        Me.lblDomain.TabIndex = 1
        Me.lblDomain.Text = "Domain"
        '
        'lblPCName
        '
        Me.lblPCName.Location = New System.Drawing.Point(101, 33)
        Me.lblPCName.Name = "lblPCName"
        Me.lblPCName.Size = New System.Drawing.Size(58, 13)
        Me.lblPCName.TabIndex = 0
        Me.lblPCName.Text = "Computer"
        '
        'lblLastName
        '
        Me.lblLastName.Location = New System.Drawing.Point(16, 84)
        Me.lblLastName.Name = "lblLastName"
        Me.lblLastName.Size = New System.Drawing.Size(50, 13)
        Me.lblLastName.TabIndex = 3
        Me.lblLastName.Text = "Last Name"
        '
        'txtLastName
        '
        Me.txtLastName.Location = New System.Drawing.Point(72, 77)
        Me.txtLastName.Name = "txtLastName"
        Me.txtLastName.Size = New System.Drawing.Size(188, 20)
        Me.txtLastName.TabIndex = 2
        '
        'txtFirstName
        '
        Me.txtFirstName.Location = New System.Drawing.Point(72, 51)
        Me.txtFirstName.Name = "txtFirstName"
        Me.txtFirstName.Size = New System.Drawing.Size(188, 20)
        Me.txtFirstName.TabIndex = 1
        '
        'lblFirstName
        '
        Me.lblFirstName.Location = New System.Drawing.Point(15, 58)
        Me.lblFirstName.Name = "lblFirstName"
        Me.lblFirstName.Size = New System.Drawing.Size(51, 13)
        Me.lblFirstName.TabIndex = 0
        Me.lblFirstName.Text = "First Name"
        '
        'grpCompany
        '
        Me.grpCompany.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCompany.Controls.Add(Me.txtLicenseKey)
        Me.grpCompany.Controls.Add(Me.lblKey)
        Me.grpCompany.Controls.Add(Me.txtCompanyPassword)
        Me.grpCompany.Controls.Add(Me.lblCompanyPassword)
        Me.grpCompany.Controls.Add(Me.lblCompanyID)
        Me.grpCompany.Controls.Add(Me.txtCompanyID)
        Me.grpCompany.Location = New System.Drawing.Point(7, 267)
        Me.grpCompany.Name = "grpCompany"
        Me.grpCompany.Size = New System.Drawing.Size(512, 91)
        Me.grpCompany.TabIndex = 1
        Me.grpCompany.Text = "VDM Appliance ID"
        '
        'txtLicenseKey
        '
        Me.txtLicenseKey.Location = New System.Drawing.Point(72, 56)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Properties.Appearance.Options.UseTextOptions = True
        Me.txtLicenseKey.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.txtLicenseKey.Size = New System.Drawing.Size(433, 20)
        Me.txtLicenseKey.TabIndex = 2
        '
        'lblKey
        '
        Me.lblKey.Location = New System.Drawing.Point(10, 63)
        Me.lblKey.Name = "lblKey"
        Me.lblKey.Size = New System.Drawing.Size(56, 13)
        Me.lblKey.TabIndex = 4
        Me.lblKey.Text = "License Key"
        '
        'txtCompanyPassword
        '
        Me.txtCompanyPassword.Location = New System.Drawing.Point(354, 24)
        Me.txtCompanyPassword.Name = "txtCompanyPassword"
        Me.txtCompanyPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtCompanyPassword.Size = New System.Drawing.Size(151, 20)
        Me.txtCompanyPassword.TabIndex = 1
        '
        'lblCompanyPassword
        '
        Me.lblCompanyPassword.Location = New System.Drawing.Point(241, 31)
        Me.lblCompanyPassword.Name = "lblCompanyPassword"
        Me.lblCompanyPassword.Size = New System.Drawing.Size(107, 13)
        Me.lblCompanyPassword.TabIndex = 2
        Me.lblCompanyPassword.Text = "Appliance Password"
        '
        'lblCompanyID
        '
        Me.lblCompanyID.Location = New System.Drawing.Point(7, 31)
        Me.lblCompanyID.Name = "lblCompanyID"
        Me.lblCompanyID.Size = New System.Drawing.Size(59, 13)
        Me.lblCompanyID.TabIndex = 1
        Me.lblCompanyID.Text = "Appliance ID"
        '
        'txtCompanyID
        '
        Me.txtCompanyID.Location = New System.Drawing.Point(72, 24)
        Me.txtCompanyID.Name = "txtCompanyID"
        Me.txtCompanyID.Size = New System.Drawing.Size(163, 20)
        Me.txtCompanyID.TabIndex = 0
        '
        'RegisterVDM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(525, 602)
        Me.Controls.Add(Me.PanelMain)
        Me.IconOptions.Icon = CType(resources.GetObject("RegisterVDM.IconOptions.Icon"), System.Drawing.Icon)
        Me.Name = "RegisterVDM"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Register Zaldatro VDM"
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelMain.ResumeLayout(False)
        Me.PanelMain.PerformLayout()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        CType(Me.cmbVDMVersion.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpUser.ResumeLayout(False)
        Me.grpUser.PerformLayout()
        CType(Me.cmbCountry.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtEmail.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPrimaryPhone.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpPCInformation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpPCInformation.ResumeLayout(False)
        Me.grpPCInformation.PerformLayout()
        CType(Me.txtLastName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFirstName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpCompany, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCompany.ResumeLayout(False)
        Me.grpCompany.PerformLayout()
        CType(Me.txtLicenseKey.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCompanyPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCompanyID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LogoPictureBox As PictureBox
    Friend WithEvents Label1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents PanelMain As DevExpress.XtraEditors.PanelControl
    Friend WithEvents grpUser As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lblEmail As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtEmail As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtPrimaryPhone As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblPrimaryPhone As DevExpress.XtraEditors.LabelControl
    Friend WithEvents grpPCInformation As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lblCurrentUSer As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl9 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl8 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblOperatingSystem As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblVersion As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblDomain As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblPCName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblLastName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtLastName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtFirstName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblFirstName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents grpCompany As DevExpress.XtraEditors.GroupControl
    Friend WithEvents txtLicenseKey As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblKey As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtCompanyPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblCompanyPassword As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCompanyID As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtCompanyID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents btnRegister As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents cmbVDMVersion As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents cmbCountry As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
End Class
End Namespace
