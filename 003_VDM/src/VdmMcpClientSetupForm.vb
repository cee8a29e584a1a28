' Shows the setup message from VdmMcpClientConfiguration in a read-only editor, with a button that
' copies it to the clipboard. The constructor builds the whole layout in code: a wrapping
' instruction label, the message, and a right-to-left row of buttons.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors

Partial Class VdmMcpClientSetupForm
    Friend Sub New(address As String, serverRunning As Boolean, environmentReady As Boolean)
        Text = "VDM MCP — Assistant setup" : Name = "VdmMcpClientSetupForm" : StartPosition = FormStartPosition.CenterScreen : AutoScaleMode = AutoScaleMode.Font
        Size = New Size(920, 650) : MinimumSize = New Size(720, 520) : LookAndFeel.UseDefaultLookAndFeel = True

        Dim panel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(12)}
        ' Percent rows are scaled by their total of 209, so the label, message and buttons get
        ' about 31%, 48% and 21% of the height.
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 65.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 44.0F))

        Dim instructions As New LabelControl With {
            .Text = "Copy this setup message and paste it directly into your assistant's chat." & vbCrLf &
                    "It tells the assistant how to configure the connection, verify it, and discover VDM's tools. It contains no API key.",
            .AutoSizeMode = LabelAutoSizeMode.Vertical, .Dock = DockStyle.Fill}
        instructions.Appearance.TextOptions.WordWrap = WordWrap.Wrap
        panel.Controls.Add(instructions, 0, 0)

        ' SetupMessage throws ArgumentException for an address that doesn't match the saved one,
        ' so construction fails before the form can be shown.
        Dim setupMessage = VdmMcpClientConfiguration.SetupMessage(address, serverRunning, environmentReady)
        Dim messageEdit As New MemoEdit With {.Name = "McpSetupMessage", .Dock = DockStyle.Fill, .Text = setupMessage}
        messageEdit.Properties.ReadOnly = True : messageEdit.Properties.WordWrap = True
        panel.Controls.Add(messageEdit, 0, 1)

        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim closeButton As New SimpleButton With {.Text = "Close", .Width = 90, .Height = 30, .DialogResult = DialogResult.Cancel}
        Dim copyButton As New SimpleButton With {.Text = "Copy setup message", .Width = 190, .Height = 30}
        ' Copies the captured string rather than the editor text. The button label changes only
        ' after a successful copy, and a clipboard error falls back to asking the user to copy by
        ' hand.
        AddHandler copyButton.Click, Sub()
                                         Try
                                             Clipboard.SetText(setupMessage) : copyButton.Text = "Setup message copied"
                                         Catch ex As Exception
                                             XtraMessageBox.Show(Me, "Clipboard is unavailable. Select and copy the setup message.", "Copy setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                         End Try
                                     End Sub
        ' With right-to-left flow the first control added sits rightmost, so Close ends at the
        ' right edge and the copy button sits to its left.
        actions.Controls.Add(closeButton) : actions.Controls.Add(copyButton)
        panel.Controls.Add(actions, 0, 2)
        ' CancelButton makes Escape trigger Close, whose Cancel DialogResult closes the form when
        ' it is shown modally.
        Controls.Add(panel) : CancelButton = closeButton
    End Sub
End Class
