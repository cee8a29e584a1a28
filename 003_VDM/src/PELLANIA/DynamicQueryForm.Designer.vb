Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicQueryForm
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
        Me.TxtDynamicQuery = New DevExpress.XtraRichEdit.RichEditControl()
        Me.BtnOkay = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TxtDynamicQuery
        '
        Me.TxtDynamicQuery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtDynamicQuery.Location = New System.Drawing.Point(0, 0)
        Me.TxtDynamicQuery.Name = "TxtDynamicQuery"
        Me.TxtDynamicQuery.Options.HorizontalRuler.Visibility = DevExpress.XtraRichEdit.RichEditRulerVisibility.Hidden
        Me.TxtDynamicQuery.Options.VerticalRuler.Visibility = DevExpress.XtraRichEdit.RichEditRulerVisibility.Hidden
        Me.TxtDynamicQuery.Size = New System.Drawing.Size(839, 389)
        Me.TxtDynamicQuery.TabIndex = 1
        Me.TxtDynamicQuery.Views.DraftView.AllowDisplayLineNumbers = True
        Me.TxtDynamicQuery.Views.SimpleView.AllowDisplayLineNumbers = True
        '
        'BtnOkay
        '
        Me.BtnOkay.Location = New System.Drawing.Point(676, 6)
        Me.BtnOkay.Name = "BtnOkay"
        Me.BtnOkay.Size = New System.Drawing.Size(75, 23)
        Me.BtnOkay.TabIndex = 1
        Me.BtnOkay.Text = "Okay"
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(757, 6)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 0
        Me.BtnCancel.Text = "Cancel"
        '
        'PanelControl2
        '
        Me.PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Default
        Me.PanelControl2.Controls.Add(Me.BtnOkay)
        Me.PanelControl2.Controls.Add(Me.BtnCancel)
        Me.PanelControl2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelControl2.Location = New System.Drawing.Point(0, 354)
        Me.PanelControl2.Name = "PanelControl2"
        Me.PanelControl2.Size = New System.Drawing.Size(839, 35)
        Me.PanelControl2.TabIndex = 4
        '
        'DynamicQueryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(839, 389)
        Me.Controls.Add(Me.TxtDynamicQuery)
        Me.Controls.Add(Me.PanelControl2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "DynamicQueryForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dynamic Query"
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TxtDynamicQuery As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents BtnOkay As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
End Class
End Namespace
