' Builds and drives the email profile editor inside the main ribbon form.
' SetupEmailProfileTransportEditor creates the transport combo, the Graph credential fields and a
' token editor for recipients, then arranges them with the existing SMTP controls in a nine-row
' table hosted in XtraScrollableControl2. SMTP controls and their Graph counterparts share table
' cells through overlay panels. UpdateEmailTransportEditor swaps which set is visible and resizes
' the layout whenever the combo changes. Recipients are edited as tokens but mirrored as a
' semicolon-separated string in txtProfileRecipient, which CreateEmailProfileFromEditor and
' ValidateEmailProfileEditor read back through GetEmailProfileRecipientsValue.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository

Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Must run before any other member here touches cmbEmailTransport, the Graph fields or
    ''' emailProfileLayout, since they are created here. It also discards whatever
    ''' XtraScrollableControl2 already contains.
    ''' </summary>
    Private Sub SetupEmailProfileTransportEditor()
        cmbEmailTransport = New DevExpress.XtraEditors.ComboBoxEdit() With {
            .Name = "cmbEmailTransport",
            .TabIndex = 0
        }
        ' Item order is significant: SelectedEmailTransport treats index 1 as Microsoft Graph and
        ' every other index as SMTP.
        cmbEmailTransport.Properties.Items.AddRange(New Object() {"SMTP", "Microsoft Graph"})
        ' Hiding the text editor makes the combo pick-only, so the selection is always one of the
        ' two items.
        cmbEmailTransport.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor

        lblEmailTransport = New DevExpress.XtraEditors.LabelControl() With {.Name = "lblEmailTransport", .Text = "Delivery Method:"}
        lblGraphTenantId = New DevExpress.XtraEditors.LabelControl() With {.Name = "lblGraphTenantId", .Text = "Tenant ID:"}
        lblGraphClientId = New DevExpress.XtraEditors.LabelControl() With {.Name = "lblGraphClientId", .Text = "Client ID:"}
        lblGraphClientSecret = New DevExpress.XtraEditors.LabelControl() With {.Name = "lblGraphClientSecret", .Text = "Client Secret:"}
        txtGraphTenantId = New DevExpress.XtraEditors.TextEdit() With {.Name = "txtGraphTenantId", .TabIndex = 1}
        txtGraphClientId = New DevExpress.XtraEditors.TextEdit() With {.Name = "txtGraphClientId", .TabIndex = 2}
        txtGraphClientSecret = New DevExpress.XtraEditors.TextEdit() With {.Name = "txtGraphClientSecret", .TabIndex = 3}
        ' All three Graph fields are masked with '*', not just the secret.
        txtGraphTenantId.Properties.PasswordChar = "*"c
        txtGraphClientId.Properties.PasswordChar = "*"c
        txtGraphClientSecret.Properties.PasswordChar = "*"c

        emailProfileRecipients = New DevExpress.XtraEditors.TokenEdit() With {.Name = "emailProfileRecipients", .TabIndex = 5}
        emailProfileRecipients.Properties.AutoHeightMode = DevExpress.XtraEditors.TokenEditAutoHeightMode.RestrictedExpand
        emailProfileRecipients.Properties.DeleteTokenOnGlyphClick = DevExpress.Utils.DefaultBoolean.True
        ' Manual mode lets the user type free text; each finished token is passed to
        ' EmailProfileRecipients_ValidateToken before it is accepted.
        emailProfileRecipients.Properties.EditMode = DevExpress.XtraEditors.TokenEditMode.Manual
        emailProfileRecipients.Properties.Separators.AddRange(New String() {";", ",", " ;", "; ", " ", " ,", ", "})
        emailProfileRecipients.Properties.ShowRemoveTokenButtons = True
        AddHandler emailProfileRecipients.ValidateToken, AddressOf EmailProfileRecipients_ValidateToken
        ' Keeps txtProfileRecipient holding the string form of the tokens after every change.
        AddHandler emailProfileRecipients.EditValueChanged, AddressOf EmailProfileRecipients_EditValueChanged

        LabelControl65.Text = "SMTP Server:"
        LabelControl64.Text = "Port:"
        LabelControl59.Text = "User Name:"
        LabelControl57.Text = "Password:"
        lblRecipient.Text = "To:"
        LabelControl66.Text = "Enter an address, then press Enter or ; to add it."

        ' Every caption in the left column gets the same right-aligned, cell-filling style,
        ' including lblRecipient and lblFrom.
        Dim labels = New DevExpress.XtraEditors.LabelControl() {lblEmailTransport, LabelControl65, LabelControl64, LabelControl59, LabelControl57, lblGraphTenantId, lblGraphClientId, lblGraphClientSecret, lblRecipient, lblFrom}
        For Each labelControl In labels
            ConfigureEmailProfileLabel(labelControl)
        Next

        ' These margins only last for controls placed directly in the table;
        ' CreateEmailProfileOverlayPanel resets its children's margins to 0 and pads the panel
        ' instead.
        Dim fields = New Control() {cmbEmailTransport, txtProfileMailServer, txtProfileMailServerPort, txtProfileMailServerUserName, txtProfileMailServerPassword, txtGraphTenantId, txtGraphClientId, txtGraphClientSecret, emailProfileRecipients, txtProfileFrom}
        For Each fieldControl In fields
            fieldControl.Dock = DockStyle.Fill
            fieldControl.Margin = New Padding(0, 2, 0, 2)
        Next

        ' txtProfileRecipient is not placed in the new layout; it only carries the recipient
        ' string, so it is taken out of the tab sequence.
        txtProfileRecipient.TabStop = False

        ' lblEmailDesc and LabelControl66 get the same italic grey hint style, filling their cells
        ' with no margin.
        lblEmailDesc.AutoSizeMode = LabelAutoSizeMode.None
        lblEmailDesc.Dock = DockStyle.Fill
        lblEmailDesc.Appearance.Font = New Font(lblEmailDesc.Font, FontStyle.Italic)
        lblEmailDesc.Appearance.ForeColor = SystemColors.GrayText
        lblEmailDesc.Appearance.Options.UseFont = True
        lblEmailDesc.Appearance.Options.UseForeColor = True
        lblEmailDesc.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        lblEmailDesc.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblEmailDesc.Margin = New Padding(0)

        LabelControl66.AutoSizeMode = LabelAutoSizeMode.None
        LabelControl66.Dock = DockStyle.Fill
        LabelControl66.Appearance.Font = New Font(LabelControl66.Font, FontStyle.Italic)
        LabelControl66.Appearance.ForeColor = SystemColors.GrayText
        LabelControl66.Appearance.Options.UseFont = True
        LabelControl66.Appearance.Options.UseForeColor = True
        LabelControl66.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        LabelControl66.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        LabelControl66.Margin = New Padding(0)

        chkEmailProfileSSL.Dock = DockStyle.Left
        chkEmailProfileSSL.Margin = New Padding(6, 0, 0, 0)
        chkEmailProfileSSL.Width = 100
        chkEmailProfileSSL.Properties.Caption = "Enable SSL"

        btnSendTestEmail.AutoSize = False
        btnSendTestEmail.Size = New Size(142, 30)
        btnSendTestEmail.Text = "Send Test Email"
        btnSendTestEmail.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        btnSendTestEmail.Margin = New Padding(0, 2, 0, 2)

        ' Rows are: 0 test button, 1 description, 2 transport, 3 server or tenant, 4 port and SSL
        ' or client ID, 5 user name or client secret, 6 password, 7 recipients with hint, 8 from.
        ' The SMTP heights sum to 38+24+5×28+44+28 = 274, the layout height set below.
        emailProfileLayout = New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 2,
            .Location = New Point(12, 6),
            .Padding = New Padding(0),
            .RowCount = 9
        }
        emailProfileLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        emailProfileLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        ' Kept in a field so UpdateEmailTransportEditor can shrink the password row to 0 in Graph
        ' mode, giving 274−28 = 246.
        emailProfilePasswordRowStyle = New RowStyle(SizeType.Absolute, 28)
        emailProfileLayout.RowStyles.Add(emailProfilePasswordRowStyle)
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        emailProfileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))

        Dim commandActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .TabIndex = 7,
            .TabStop = False,
            .WrapContents = False
        }
        commandActions.Controls.Add(btnSendTestEmail)
        emailProfileLayout.Controls.Add(commandActions, 0, 0)
        emailProfileLayout.SetColumnSpan(commandActions, 2)
        emailProfileLayout.Controls.Add(lblEmailDesc, 0, 1)
        emailProfileLayout.SetColumnSpan(lblEmailDesc, 2)
        emailProfileLayout.Controls.Add(lblEmailTransport, 0, 2)
        emailProfileLayout.Controls.Add(cmbEmailTransport, 1, 2)
        ' Each overlay panel stacks an SMTP control and its Graph counterpart, both docked to fill
        ' the same cell. Only the one made visible by UpdateEmailTransportEditor shows.
        emailProfileLayout.Controls.Add(CreateEmailProfileOverlayPanel(New Padding(0, 0, 3, 0), LabelControl65, lblGraphTenantId), 0, 3)
        Dim smtpServerPanel = CreateEmailProfileOverlayPanel(New Padding(0, 2, 0, 2), txtProfileMailServer, txtGraphTenantId)
        smtpServerPanel.TabIndex = 1
        emailProfileLayout.Controls.Add(smtpServerPanel, 1, 3)

        ' Groups the port box (fixed 150 px) and the SSL checkbox (remaining width) so the pair
        ' can be hidden together as one overlay child.
        emailProfileSmtpPortPanel = New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 2,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .RowCount = 1,
            .TabIndex = 0,
            .TabStop = False
        }
        emailProfileSmtpPortPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        emailProfileSmtpPortPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        emailProfileSmtpPortPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        txtProfileMailServerPort.Dock = DockStyle.Fill
        txtProfileMailServerPort.Margin = New Padding(0)
        emailProfileSmtpPortPanel.Controls.Add(txtProfileMailServerPort, 0, 0)
        emailProfileSmtpPortPanel.Controls.Add(chkEmailProfileSSL, 1, 0)
        emailProfileLayout.Controls.Add(CreateEmailProfileOverlayPanel(New Padding(0, 0, 3, 0), LabelControl64, lblGraphClientId), 0, 4)
        ' The whole port panel is the SMTP child of this overlay, so hiding it hides the port box
        ' and the SSL checkbox at once.
        Dim smtpPortPanel = CreateEmailProfileOverlayPanel(New Padding(0, 2, 0, 2), emailProfileSmtpPortPanel, txtGraphClientId)
        smtpPortPanel.TabIndex = 2
        emailProfileLayout.Controls.Add(smtpPortPanel, 1, 4)
        emailProfileLayout.Controls.Add(CreateEmailProfileOverlayPanel(New Padding(0, 0, 3, 0), LabelControl59, lblGraphClientSecret), 0, 5)
        Dim smtpCredentialsPanel = CreateEmailProfileOverlayPanel(New Padding(0, 2, 0, 2), txtProfileMailServerUserName, txtGraphClientSecret)
        smtpCredentialsPanel.TabIndex = 3
        emailProfileLayout.Controls.Add(smtpCredentialsPanel, 1, 5)
        ' The password has no Graph counterpart, so it sits directly in row 6 and that row is
        ' collapsed instead of overlaid.
        txtProfileMailServerPassword.TabIndex = 4
        emailProfileLayout.Controls.Add(LabelControl57, 0, 6)
        emailProfileLayout.Controls.Add(txtProfileMailServerPassword, 1, 6)
        ' The token editor (26 px) sits above the hint line (16 px); together they fit the 44 px
        ' row 7.
        Dim recipientInputLayout = New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 1,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .RowCount = 2,
            .TabIndex = 5,
            .TabStop = False
        }
        recipientInputLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        recipientInputLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        recipientInputLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        recipientInputLayout.Controls.Add(emailProfileRecipients, 0, 0)
        recipientInputLayout.Controls.Add(LabelControl66, 0, 1)
        ' Mirrors the input layout's row heights so "To:" lines up with the token editor rather
        ' than being centred across the hint line.
        Dim recipientLabelLayout = New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 1,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .RowCount = 2,
            .TabStop = False
        }
        recipientLabelLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        recipientLabelLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        recipientLabelLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        recipientLabelLayout.Controls.Add(lblRecipient, 0, 0)
        emailProfileLayout.Controls.Add(recipientLabelLayout, 0, 7)
        emailProfileLayout.Controls.Add(recipientInputLayout, 1, 7)
        txtProfileFrom.TabIndex = 6
        emailProfileLayout.Controls.Add(lblFrom, 0, 8)
        emailProfileLayout.Controls.Add(txtProfileFrom, 1, 8)

        Dim layoutPanel As New DevExpress.XtraEditors.PanelControl() With {
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Dock = DockStyle.Fill
        }
        layoutPanel.Controls.Add(emailProfileLayout)

        ' 326 is the SMTP height; UpdateEmailTransportEditor switches it to 298, the same 28 px
        ' saved by the collapsed password row.
        emailProfileSetupGroup = New DevExpress.XtraEditors.GroupControl() With {
            .Dock = DockStyle.Top,
            .Height = 326,
            .Name = "EmailProfileSetupGroup",
            .Text = "Email Profile Setup"
        }
        emailProfileSetupGroup.Controls.Add(layoutPanel)

        ' Width is the group's client width minus 24, clamped to 320..1050. For example, 900 gives
        ' 876, 300 gives 320 and 1200 gives 1050.
        AddHandler emailProfileSetupGroup.ClientSizeChanged, Sub(sender, e)
                                                                 Dim candidateWidth = Math.Max(320, emailProfileSetupGroup.ClientSize.Width - 24)
                                                                 emailProfileLayout.Width = Math.Min(1050, candidateWidth)
                                                             End Sub
        ' Applies the same clamp once now, because the handler only runs on later size changes.
        emailProfileLayout.Width = Math.Min(1050, Math.Max(320, emailProfileSetupGroup.ClientSize.Width - 24))
        emailProfileLayout.Height = 274

        ' Layout is suspended while the container's previous children are cleared and the group is
        ' added, then recalculated once.
        XtraScrollableControl2.SuspendLayout()
        XtraScrollableControl2.Controls.Clear()
        XtraScrollableControl2.Padding = New Padding(10)
        XtraScrollableControl2.Controls.Add(emailProfileSetupGroup)
        XtraScrollableControl2.ResumeLayout(True)
        ' The handler is attached before the index is set, so setting it can run the update. The
        ' explicit call below still applies the SMTP state if index 0 raises no change.
        AddHandler cmbEmailTransport.SelectedIndexChanged, AddressOf EmailTransport_SelectedIndexChanged
        cmbEmailTransport.SelectedIndex = 0
        UpdateEmailTransportEditor()

    End Sub

    ''' <summary>
    ''' Right-aligns the caption and centres it vertically in its cell, leaving a 3 px gap before
    ''' the field column.
    ''' </summary>
    Private Shared Sub ConfigureEmailProfileLabel(ByVal label As DevExpress.XtraEditors.LabelControl)
        label.AutoSizeMode = LabelAutoSizeMode.None
        label.Dock = DockStyle.Fill
        label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        label.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        label.Margin = New Padding(0, 0, 3, 0)

    End Sub

    ''' <summary>
    ''' Returns a borderless, non-tab-stop panel filling its cell, with every child docked to fill
    ''' it so the children overlap exactly. Spacing comes from contentPadding, because the
    ''' children's margins are zeroed.
    ''' </summary>
    Private Shared Function CreateEmailProfileOverlayPanel(ByVal contentPadding As Padding, ByVal ParamArray childControls() As Control) As DevExpress.XtraEditors.PanelControl

        Dim panel As New DevExpress.XtraEditors.PanelControl() With {
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = contentPadding
        }
        panel.TabStop = False

        For Each childControl In childControls
            childControl.Dock = DockStyle.Fill
            childControl.Margin = New Padding(0)
            panel.Controls.Add(childControl)
        Next

        Return panel

    End Function

    Private Sub EmailProfileRecipients_ValidateToken(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.TokenEditValidateTokenEventArgs)

        Dim address = e.Description.Trim()
        If IsLikelyEmailProfileAddress(address) Then
            e.IsValid = True
            Dim atIndex = address.LastIndexOf("@"c)
            ' The description is only rewritten when an '@' exists past the first character;
            ' otherwise it is left exactly as typed.
            If atIndex > 0 Then
                e.Description = address.Substring(0, atIndex) & "@" & address.Substring(atIndex + 1).ToLowerInvariant()
            End If
        Else
            e.IsValid = False
        End If

    End Sub

    ''' <summary>
    ''' Each token add or remove rewrites txtProfileRecipient, so code reading that box sees the
    ''' current token list.
    ''' </summary>
    Private Sub EmailProfileRecipients_EditValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        txtProfileRecipient.Text = GetEmailProfileRecipientsValue()

    End Sub

    Private Shared Function IsLikelyEmailProfileAddress(ByVal input As String) As Boolean

        If String.IsNullOrWhiteSpace(input) Then Return False

        Dim emailAddress = input.Trim().Trim(","c, ";"c)

        ' Parse failures from MailAddress and invalid names from IdnMapping both throw, and any
        ' exception simply means the address is rejected.
        Try
            Dim addressInfo = New System.Net.Mail.MailAddress(emailAddress)
            Dim host = New Globalization.IdnMapping().GetAscii(addressInfo.Host)
            Dim labels = host.Split("."c)

            If labels.Length < 2 Then Return False

            For Each label In labels
                If label.Length = 0 OrElse label.Length > 63 Then Return False
                If label.StartsWith("-"c) OrElse label.EndsWith("-"c) Then Return False
                If Not System.Text.RegularExpressions.Regex.IsMatch(label, "^[A-Za-z0-9-]+$") Then Return False
            Next

            Dim topLevelDomain = labels(labels.Length - 1)
            Return topLevelDomain.Length >= 2 AndAlso topLevelDomain.Length <= 63 AndAlso addressInfo.Address.Length <= 254
        Catch
            Return False
        End Try

    End Function

    Private Function GetEmailProfileRecipientsValue() As String

        If emailProfileRecipients Is Nothing Then Return txtProfileRecipient.Text
        Return Convert.ToString(emailProfileRecipients.EditValue).Replace(",", ";").Trim().Trim(";"c)

    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. The semicolon form goes to txtProfileRecipient, and the
    ''' comma form to the token editor, whose separators split it back into tokens.
    ''' </summary>
    Private Sub SetEmailProfileRecipientsValue(ByVal value As String)

        Dim recipients = If(value, String.Empty).Replace(",", ";").Trim().Trim(";"c)
        txtProfileRecipient.Text = recipients
        If emailProfileRecipients IsNot Nothing Then
            emailProfileRecipients.EditValue = recipients.Replace(";", ",")
        End If

    End Sub

    Private Sub EmailTransport_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        UpdateEmailTransportEditor()

    End Sub

    ''' <summary>
    ''' Any index other than 1, including -1 or a combo not yet created, counts as SMTP.
    ''' </summary>
    Private Function SelectedEmailTransport() As EmailTransport

        If cmbEmailTransport IsNot Nothing AndAlso cmbEmailTransport.SelectedIndex = 1 Then Return EmailTransport.MicrosoftGraph
        Return EmailTransport.Smtp

    End Function

    ''' <summary>
    ''' Does nothing until setup has created the combo. SMTP and Graph controls are shown as exact
    ''' opposites. Group and layout heights switch between 326/274 and 298/246, and PerformLayout
    ''' makes the table apply the changed password row height at once.
    ''' </summary>
    Private Sub UpdateEmailTransportEditor()

        If cmbEmailTransport Is Nothing Then Return

        Dim usingGraph = SelectedEmailTransport() = EmailTransport.MicrosoftGraph
        For Each control In New Control() {txtProfileMailServer, txtProfileMailServerPort, txtProfileMailServerUserName, txtProfileMailServerPassword, chkEmailProfileSSL, emailProfileSmtpPortPanel, LabelControl65, LabelControl64, LabelControl59, LabelControl57}
            control.Visible = Not usingGraph
        Next
        For Each control In New Control() {txtGraphTenantId, txtGraphClientId, txtGraphClientSecret, lblGraphTenantId, lblGraphClientId, lblGraphClientSecret}
            control.Visible = usingGraph
        Next
        ' txtProfileFrom serves both transports; only its caption changes, and
        ' ValidateEmailProfileEditor reports it as "Sender Mailbox" in Graph mode.
        lblFrom.Text = If(usingGraph, "Sender Mailbox:", "From:")
        If emailProfilePasswordRowStyle IsNot Nothing Then emailProfilePasswordRowStyle.Height = If(usingGraph, 0, 28)
        If emailProfileSetupGroup IsNot Nothing Then emailProfileSetupGroup.Height = If(usingGraph, 298, 326)
        If emailProfileLayout IsNot Nothing Then
            emailProfileLayout.Height = If(usingGraph, 246, 274)
            emailProfileLayout.PerformLayout()
        End If
        UpdateEmailProfileTabOrder()
        lblEmailDesc.Text = If(usingGraph,
                               "Use an unattended Microsoft Graph application with Mail.Send and Mail.ReadWrite application permissions.",
                               "Configure the SMTP server used by this reusable email profile.")

    End Sub

    ''' <summary>
    ''' TabIndex is ordered within each parent container. Controls sharing an overlay panel can both
    ''' be 0 because only one is visible. Port (0) precedes SSL (1) inside the port panel. Password
    ''' 4 and From 6 interleave with the panel indices 1, 2, 3 and 5 set during setup.
    ''' </summary>
    Private Sub UpdateEmailProfileTabOrder()

        cmbEmailTransport.TabIndex = 0
        txtProfileMailServer.TabIndex = 0
        txtGraphTenantId.TabIndex = 0
        emailProfileSmtpPortPanel.TabIndex = 0
        txtGraphClientId.TabIndex = 0
        txtProfileMailServerPort.TabIndex = 0
        chkEmailProfileSSL.TabIndex = 1
        txtProfileMailServerUserName.TabIndex = 0
        txtGraphClientSecret.TabIndex = 0
        txtProfileMailServerPassword.TabIndex = 4
        emailProfileRecipients.TabIndex = 0
        txtProfileFrom.TabIndex = 6
        btnSendTestEmail.TabIndex = 0

    End Sub

    ''' <summary>
    ''' Every field is read whatever the selected transport, so values typed into the hidden set are
    ''' kept in the profile. The port is passed as raw text.
    ''' </summary>
    Private Function CreateEmailProfileFromEditor() As EmailProfile

        Return New EmailProfile() With {
            .Transport = SelectedEmailTransport(),
            .MailServer = txtProfileMailServer.Text,
            .Port = txtProfileMailServerPort.Text,
            .UserName = txtProfileMailServerUserName.Text,
            .Password = txtProfileMailServerPassword.Text,
            .SSL = chkEmailProfileSSL.Checked,
            .Recipient = GetEmailProfileRecipientsValue(),
            .From = txtProfileFrom.Text,
            .GraphTenantId = txtGraphTenantId.Text,
            .GraphClientId = txtGraphClientId.Text,
            .GraphClientSecret = txtGraphClientSecret.Text
        }

    End Function

    ''' <summary>
    ''' SMTP profiles always pass here. For Graph, every blank required field is listed in a single
    ''' message, so an empty Tenant ID and To give "Please provide: Tenant ID, To." and the method
    ''' returns False.
    ''' </summary>
    Private Function ValidateEmailProfileEditor() As Boolean

        If SelectedEmailTransport() <> EmailTransport.MicrosoftGraph Then Return True

        Dim missing As New List(Of String)()
        If String.IsNullOrWhiteSpace(txtGraphTenantId.Text) Then missing.Add("Tenant ID")
        If String.IsNullOrWhiteSpace(txtGraphClientId.Text) Then missing.Add("Client ID")
        If String.IsNullOrWhiteSpace(txtGraphClientSecret.Text) Then missing.Add("Client Secret")
        If String.IsNullOrWhiteSpace(txtProfileFrom.Text) Then missing.Add("Sender Mailbox")
        If String.IsNullOrWhiteSpace(GetEmailProfileRecipientsValue()) Then missing.Add("To")
        If missing.Count = 0 Then Return True

        DevExpress.XtraEditors.XtraMessageBox.Show("Please provide: " & String.Join(", ", missing) & ".", "Missing Microsoft Graph Configuration")
        Return False

    End Function

    ''' <summary>
    ''' Skipped at design time. The null check makes repeat calls no-ops, so the item and its
    ''' CheckedChanged handler are added only once.
    ''' </summary>
    Private Sub SetupAutoDetectAceDataTypesOption()

        If System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then Return
        If ChkAutoDetectAceDataTypes IsNot Nothing Then Return

        ChkAutoDetectAceDataTypes = New DevExpress.XtraBars.BarCheckItem() With {
            .BindableChecked = True,
            .Caption = "Auto Detect ACE Data Types",
            .Checked = False,
            .Hint = "Detect ACE advanced query column data types from schema metadata.",
            .Name = "ChkAutoDetectAceDataTypes",
            .RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        }

        ' The icon is built from inline SVG markup; if that fails, the item stays without an
        ' image.
        Try
            ChkAutoDetectAceDataTypes.ImageOptions.SvgImage = CreateSvgImage(
                "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 32 32""><path fill=""#0078D4"" d=""M5 5h22v4H5zM5 14h22v4H5zM5 23h22v4H5z""/><path fill=""#F7630C"" d=""M9 3h3v26H9zM20 3h3v26h-3z""/></svg>")
        Catch ex As Exception
        End Try

        ' The item takes the ribbon's current MaxItemId and then advances it, so the next added
        ' item gets a different Id.
        Try
            ChkAutoDetectAceDataTypes.Id = RibbonControl.MaxItemId
            RibbonControl.MaxItemId += 1
            RibbonControl.Items.Add(ChkAutoDetectAceDataTypes)
        Catch ex As Exception
        End Try

        ' This is wired even if ribbon registration above failed, because each step's exceptions
        ' are contained separately.
        AddHandler ChkAutoDetectAceDataTypes.CheckedChanged, AddressOf ChkAutoDetectAceDataTypes_CheckedChanged

        ' The same item is linked into both MainMenuSubQuery and RbnPageQueryOptions, so it
        ' appears in both places and a failure in one does not stop the other.
        Try
            MainMenuSubQuery.LinksPersistInfo.Add(New DevExpress.XtraBars.LinkPersistInfo(ChkAutoDetectAceDataTypes))
        Catch ex As Exception
        End Try

        Try
            RbnPageQueryOptions.ItemLinks.Add(ChkAutoDetectAceDataTypes)
        Catch ex As Exception
        End Try

        ApplyAutoDetectAceDataTypesVisibility()

    End Sub

End Class
