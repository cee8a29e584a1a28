Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OpenConnection
    Inherits DevExpress.XtraEditors.XtraForm

    'Overrides dispose to clean up the component list.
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
        Me.lstConnections = New DevExpress.XtraEditors.ListBoxControl()
        Me.btnOpenConnection = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.lstConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstConnections
        '
        Me.lstConnections.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstConnections.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstConnections.Location = New System.Drawing.Point(0, 0)
        Me.lstConnections.Name = "lstConnections"
        Me.lstConnections.Size = New System.Drawing.Size(209, 382)
        Me.lstConnections.TabIndex = 1
        '
        'btnOpenConnection
        '
        Me.btnOpenConnection.Location = New System.Drawing.Point(10, 388)
        Me.btnOpenConnection.Name = "btnOpenConnection"
        Me.btnOpenConnection.Size = New System.Drawing.Size(187, 23)
        Me.btnOpenConnection.TabIndex = 2
        Me.btnOpenConnection.Text = "Open"
        '
        'OpenConnection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(209, 419)
        Me.Controls.Add(Me.btnOpenConnection)
        Me.Controls.Add(Me.lstConnections)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "OpenConnection"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select VDM Connection"
        CType(Me.lstConnections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstConnections As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents btnOpenConnection As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
