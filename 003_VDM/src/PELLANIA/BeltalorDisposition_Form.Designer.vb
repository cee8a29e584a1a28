Imports DevExpress.XtraLayout
Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BeltalorDisposition_Form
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
        Me.PropertyGridControl1 = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnOkay = New DevExpress.XtraEditors.SimpleButton()
        Me.PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        CType(Me.PropertyGridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PropertyGridControl1
        '
        Me.PropertyGridControl1.Cursor = System.Windows.Forms.Cursors.Default
        Me.PropertyGridControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridControl1.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridControl1.Name = "PropertyGridControl1"
        Me.PropertyGridControl1.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridControl1.Size = New System.Drawing.Size(490, 311)
        Me.PropertyGridControl1.TabIndex = 0
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(403, 426)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "Cancel"
        '
        'BtnOkay
        '
        Me.BtnOkay.Location = New System.Drawing.Point(322, 426)
        Me.BtnOkay.Name = "BtnOkay"
        Me.BtnOkay.Size = New System.Drawing.Size(75, 23)
        Me.BtnOkay.TabIndex = 2
        Me.BtnOkay.Text = "Okay"
        '
        'PropertyDescriptionControl1
        '
        Me.PropertyDescriptionControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyDescriptionControl1.Location = New System.Drawing.Point(0, 311)
        Me.PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        Me.PropertyDescriptionControl1.PropertyGrid = Me.PropertyGridControl1
        Me.PropertyDescriptionControl1.Size = New System.Drawing.Size(490, 109)
        Me.PropertyDescriptionControl1.TabIndex = 3
        '
        'BeltalorDisposition_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(490, 461)
        Me.Controls.Add(Me.PropertyDescriptionControl1)
        Me.Controls.Add(Me.BtnOkay)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.PropertyGridControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "BeltalorDisposition_Form"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BeltalorDisposition_Form"
        CType(Me.PropertyGridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PropertyGridControl1 As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnOkay As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
End Class
End Namespace
