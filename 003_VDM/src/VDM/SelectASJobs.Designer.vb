Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectASJobs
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
        Me.LstASJobs = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.LstASJobs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LstASJobs
        '
        Me.LstASJobs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstASJobs.IncrementalSearch = True
        Me.LstASJobs.Location = New System.Drawing.Point(12, 12)
        Me.LstASJobs.Name = "LstASJobs"
        Me.LstASJobs.Size = New System.Drawing.Size(526, 388)
        Me.LstASJobs.TabIndex = 0
        '
        'BtnFinish
        '
        Me.BtnFinish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnFinish.Location = New System.Drawing.Point(463, 406)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(75, 23)
        Me.BtnFinish.TabIndex = 1
        Me.BtnFinish.Text = "Finish"
        '
        'SelectASJobs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(550, 440)
        Me.Controls.Add(Me.BtnFinish)
        Me.Controls.Add(Me.LstASJobs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "SelectASJobs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SelectASJobs"
        CType(Me.LstASJobs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LstASJobs As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents BtnFinish As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
