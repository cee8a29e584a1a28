<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class InsightsDataSelection
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnLoad = New DevExpress.XtraEditors.SimpleButton()
        Me.LstFiles = New DevExpress.XtraEditors.ListBoxControl()
        CType(Me.LstFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(12, 396)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(274, 23)
        Me.btnLoad.TabIndex = 4
        Me.btnLoad.Text = "Load"
        '
        'LstFiles
        '
        Me.LstFiles.Cursor = System.Windows.Forms.Cursors.Default
        Me.LstFiles.Dock = System.Windows.Forms.DockStyle.Top
        Me.LstFiles.Location = New System.Drawing.Point(0, 0)
        Me.LstFiles.Name = "LstFiles"
        Me.LstFiles.Size = New System.Drawing.Size(298, 390)
        Me.LstFiles.TabIndex = 3
        '
        'InsightsDataSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(298, 427)
        Me.Controls.Add(Me.btnLoad)
        Me.Controls.Add(Me.LstFiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "InsightsDataSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Data"
        CType(Me.LstFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnLoad As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LstFiles As DevExpress.XtraEditors.ListBoxControl

End Class
