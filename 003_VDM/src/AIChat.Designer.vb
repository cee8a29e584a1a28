<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AIChat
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
        Me.AiChatControl1 = New DevExpress.AIIntegration.WinForms.Chat.AIChatControl()
        Me.BtnSave = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnLoad = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.AiChatControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AiChatControl1
        '
        Me.AiChatControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.AiChatControl1.Appearance.BackColor = System.Drawing.Color.White
        Me.AiChatControl1.Appearance.Options.UseBackColor = True
        Me.AiChatControl1.ContentFormat = DevExpress.AIIntegration.Blazor.Chat.ResponseContentFormat.Automatic
        Me.AiChatControl1.FileUploadEnabled = DevExpress.Utils.DefaultBoolean.[True]
        Me.AiChatControl1.Location = New System.Drawing.Point(281, 12)
        Me.AiChatControl1.Name = "AiChatControl1"
        Me.AiChatControl1.Size = New System.Drawing.Size(728, 604)
        Me.AiChatControl1.TabIndex = 0
        Me.AiChatControl1.UseStreaming = DevExpress.Utils.DefaultBoolean.[False]
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(12, 12)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(75, 23)
        Me.BtnSave.TabIndex = 1
        Me.BtnSave.Text = "Save"
        '
        'BtnLoad
        '
        Me.BtnLoad.Location = New System.Drawing.Point(93, 12)
        Me.BtnLoad.Name = "BtnLoad"
        Me.BtnLoad.Size = New System.Drawing.Size(75, 23)
        Me.BtnLoad.TabIndex = 2
        Me.BtnLoad.Text = "Load"
        '
        'AIChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1021, 628)
        Me.Controls.Add(Me.BtnLoad)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.AiChatControl1)
        Me.Name = "AIChat"
        Me.Text = "AIChat"
        CType(Me.AiChatControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AiChatControl1 As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
    Friend WithEvents BtnSave As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnLoad As DevExpress.XtraEditors.SimpleButton
End Class
