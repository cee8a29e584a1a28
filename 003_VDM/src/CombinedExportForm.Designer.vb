<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CombinedExportForm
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
        Me.BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        Me.LstControls = New DevExpress.XtraEditors.CheckedListBoxControl()
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnFinish
        '
        Me.BtnFinish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnFinish.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.BtnFinish.Appearance.Options.UseFont = True
        Me.BtnFinish.Location = New System.Drawing.Point(116, 160)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(112, 36)
        Me.BtnFinish.TabIndex = 3
        Me.BtnFinish.Text = "Okay"
        '
        'LstControls
        '
        Me.LstControls.AllowDrop = True
        Me.LstControls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstControls.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LstControls.Appearance.Options.UseFont = True
        Me.LstControls.CheckOnClick = True
        Me.LstControls.IncrementalSearch = True
        Me.LstControls.ItemHeight = 32
        Me.LstControls.Items.AddRange(New DevExpress.XtraEditors.Controls.CheckedListBoxItem() {New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Details", System.Windows.Forms.CheckState.Checked), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Summary"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Pivot"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Chart")})
        Me.LstControls.Location = New System.Drawing.Point(12, 12)
        Me.LstControls.Name = "LstControls"
        Me.LstControls.Size = New System.Drawing.Size(216, 136)
        Me.LstControls.TabIndex = 2
        '
        'CombinedExportForm
        '
        Me.AcceptButton = Me.BtnFinish
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(240, 208)
        Me.Controls.Add(Me.BtnFinish)
        Me.Controls.Add(Me.LstControls)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CombinedExportForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select export contents"
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnFinish As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
End Class
