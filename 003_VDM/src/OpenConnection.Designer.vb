<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OpenConnection
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lstConnections = New DevExpress.XtraEditors.ListBoxControl()
        btnOpenConnection = New DevExpress.XtraEditors.SimpleButton()
        CType(lstConnections, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lstConnections
        ' 
        lstConnections.Cursor = Cursors.Default
        lstConnections.Dock = DockStyle.Top
        lstConnections.Location = New Point(0, 0)
        lstConnections.Name = "lstConnections"
        lstConnections.Size = New Size(209, 382)
        lstConnections.TabIndex = 1
        ' 
        ' btnOpenConnection
        ' 
        btnOpenConnection.Location = New Point(10, 388)
        btnOpenConnection.Name = "btnOpenConnection"
        btnOpenConnection.Size = New Size(187, 23)
        btnOpenConnection.TabIndex = 2
        btnOpenConnection.Text = "Open"
        ' 
        ' OpenConnection
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(209, 419)
        Controls.Add(btnOpenConnection)
        Controls.Add(lstConnections)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "OpenConnection"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Select Connection"
        CType(lstConnections, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents lstConnections As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents btnOpenConnection As DevExpress.XtraEditors.SimpleButton
End Class
