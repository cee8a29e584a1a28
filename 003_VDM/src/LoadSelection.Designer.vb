<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoadSelection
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
        Me.LstConnections = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.btnOpenConnection = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.LstConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LstConnections
        '
        Me.LstConnections.CheckOnClick = True
        Me.LstConnections.Dock = System.Windows.Forms.DockStyle.Top
        Me.LstConnections.Location = New System.Drawing.Point(0, 0)
        Me.LstConnections.Name = "LstConnections"
        Me.LstConnections.Size = New System.Drawing.Size(209, 378)
        Me.LstConnections.TabIndex = 0
        '
        'btnOpenConnection
        '
        Me.btnOpenConnection.Location = New System.Drawing.Point(10, 384)
        Me.btnOpenConnection.Name = "btnOpenConnection"
        Me.btnOpenConnection.Size = New System.Drawing.Size(187, 23)
        Me.btnOpenConnection.TabIndex = 3
        Me.btnOpenConnection.Text = "Load"
        '
        'LoadSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(209, 419)
        Me.Controls.Add(Me.btnOpenConnection)
        Me.Controls.Add(Me.LstConnections)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "LoadSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LoadSelection"
        CType(Me.LstConnections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LstConnections As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents btnOpenConnection As DevExpress.XtraEditors.SimpleButton

End Class
