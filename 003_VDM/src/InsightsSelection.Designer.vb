<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InsightsSelection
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
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.LstViews = New DevExpress.XtraEditors.ListBoxControl()
        Me.GroupControl2 = New DevExpress.XtraEditors.GroupControl()
        Me.LstExecutions = New DevExpress.XtraEditors.ListBoxControl()
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnOkay = New DevExpress.XtraEditors.SimpleButton()
        Me.GroupControl3 = New DevExpress.XtraEditors.GroupControl()
        Me.LstSchedules = New DevExpress.XtraEditors.ListBoxControl()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.LstViews, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl2.SuspendLayout()
        CType(Me.LstExecutions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GroupControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl3.SuspendLayout()
        CType(Me.LstSchedules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.LstViews)
        Me.GroupControl1.Location = New System.Drawing.Point(480, 12)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(471, 474)
        Me.GroupControl1.TabIndex = 0
        Me.GroupControl1.Text = "Views"
        '
        'LstViews
        '
        Me.LstViews.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstViews.Location = New System.Drawing.Point(2, 23)
        Me.LstViews.Name = "LstViews"
        Me.LstViews.Size = New System.Drawing.Size(467, 449)
        Me.LstViews.TabIndex = 0
        '
        'GroupControl2
        '
        Me.GroupControl2.Controls.Add(Me.LstExecutions)
        Me.GroupControl2.Location = New System.Drawing.Point(957, 12)
        Me.GroupControl2.Name = "GroupControl2"
        Me.GroupControl2.Size = New System.Drawing.Size(319, 476)
        Me.GroupControl2.TabIndex = 1
        Me.GroupControl2.Text = "Executions"
        '
        'LstExecutions
        '
        Me.LstExecutions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstExecutions.Location = New System.Drawing.Point(2, 23)
        Me.LstExecutions.Name = "LstExecutions"
        Me.LstExecutions.Size = New System.Drawing.Size(315, 451)
        Me.LstExecutions.TabIndex = 1
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(1201, 494)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 2
        Me.BtnCancel.Text = "Cancel"
        '
        'BtnOkay
        '
        Me.BtnOkay.Location = New System.Drawing.Point(1120, 494)
        Me.BtnOkay.Name = "BtnOkay"
        Me.BtnOkay.Size = New System.Drawing.Size(75, 23)
        Me.BtnOkay.TabIndex = 3
        Me.BtnOkay.Text = "Okay"
        '
        'GroupControl3
        '
        Me.GroupControl3.Controls.Add(Me.LstSchedules)
        Me.GroupControl3.Location = New System.Drawing.Point(12, 12)
        Me.GroupControl3.Name = "GroupControl3"
        Me.GroupControl3.Size = New System.Drawing.Size(462, 474)
        Me.GroupControl3.TabIndex = 4
        Me.GroupControl3.Text = "Jobs"
        '
        'LstSchedules
        '
        Me.LstSchedules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstSchedules.Location = New System.Drawing.Point(2, 23)
        Me.LstSchedules.Name = "LstSchedules"
        Me.LstSchedules.Size = New System.Drawing.Size(458, 449)
        Me.LstSchedules.TabIndex = 0
        '
        'InsightsSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1288, 529)
        Me.Controls.Add(Me.GroupControl3)
        Me.Controls.Add(Me.BtnOkay)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.GroupControl2)
        Me.Controls.Add(Me.GroupControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "InsightsSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "InsightsSelection"
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        CType(Me.LstViews, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl2.ResumeLayout(False)
        CType(Me.LstExecutions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GroupControl3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl3.ResumeLayout(False)
        CType(Me.LstSchedules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GroupControl2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnOkay As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LstViews As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents LstExecutions As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents GroupControl3 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LstSchedules As DevExpress.XtraEditors.ListBoxControl
End Class
