Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServiceSettingsForm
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
        Me.PropertyGridServiceSettings = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        CType(Me.PropertyGridServiceSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PropertyGridServiceSettings
        '
        Me.PropertyGridServiceSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.PropertyGridServiceSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyGridServiceSettings.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridServiceSettings.Name = "PropertyGridServiceSettings"
        Me.PropertyGridServiceSettings.Size = New System.Drawing.Size(616, 136)
        Me.PropertyGridServiceSettings.TabIndex = 0
        '
        'ServiceSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(616, 136)
        Me.Controls.Add(Me.PropertyGridServiceSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "ServiceSettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Service Settings"
        CType(Me.PropertyGridServiceSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PropertyGridServiceSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
End Class
End Namespace
