' Builds a dialog that shows the assistant setup message, generated from the server address, the
' running state and environment readiness. The message sits in a read-only memo, with a button
' that copies it to the clipboard. The layout is a single-column table with a fixed 65-pixel
' instruction row, a stretching middle row for the message and a fixed 44-pixel button row.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraEditors.Controls

Friend NotInheritable Class VdmMcpClientSetupForm
    Inherits XtraForm

    Friend Sub New(address As String, serverRunning As Boolean, environmentReady As Boolean)
        Me.Text = "VDM MCP — Assistant setup"
        Name = "VdmMcpClientSetupForm"
        StartPosition = FormStartPosition.CenterParent
        AutoScaleMode = AutoScaleMode.Dpi
        Size = New Size(920, 650)
        MinimumSize = New Size(720, 520)
        LookAndFeel.UseDefaultLookAndFeel = True
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(12)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 65.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        Dim instructions As New LabelControl With {.Text = "Copy this setup message and paste it directly into your assistant's chat." & vbCrLf & "It tells the assistant how to configure the connection, verify it, and discover VDM's tools. It contains no API key.", .AutoSizeMode = LabelAutoSizeMode.None, .Dock = DockStyle.Fill}
        ' NoWrap keeps the two instruction lines exactly as divided by the explicit line break.
        instructions.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        root.Controls.Add(instructions, 0, 0)
        ' Built once and shared by the memo and the copy handler, so what is copied is exactly
        ' what is displayed.
        Dim setupMessage As String = VdmMcpClientConfiguration.SetupMessage(address, serverRunning, environmentReady)
        Dim configuration As New MemoEdit With {.Name = "McpSetupMessage", .Dock = DockStyle.Fill, .Text = setupMessage}
        configuration.Properties.ReadOnly = True
        configuration.Properties.WordWrap = True
        root.Controls.Add(configuration, 0, 1)
        ' Right-to-left flow places the first-added Close button at the right edge, with Copy to
        ' its left.
        Dim buttonRow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        ' DialogResult.Cancel together with CancelButton below lets both this button and Esc close
        ' the dialog.
        Dim closeButton As New SimpleButton With {.Text = "Close", .Width = 90, .Height = 30, .DialogResult = DialogResult.Cancel}
        Dim copy As New SimpleButton With {.Text = "Copy setup message", .Width = 190, .Height = 30}
        ' Success is shown by relabelling the button. If the clipboard cannot be set, a message
        ' asks the user to select and copy the text by hand.
        AddHandler copy.Click, Sub()
                                   Try
                                       Clipboard.SetText(setupMessage)
                                       copy.Text = "Setup message copied"
                                   Catch ex As Exception
                                       XtraMessageBox.Show(Me, "Clipboard is unavailable. Select and copy the setup message.", "Copy setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                   End Try
                               End Sub
        buttonRow.Controls.Add(closeButton)
        buttonRow.Controls.Add(copy)
        root.Controls.Add(buttonRow, 0, 2)
        Controls.Add(root)
        CancelButton = closeButton
    End Sub
End Class
