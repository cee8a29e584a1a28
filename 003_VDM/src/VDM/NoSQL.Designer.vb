Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NoSQL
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
        Me.TxtFields = New DevExpress.XtraEditors.MemoEdit()
        Me.BtnSend = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.TxtFields.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TxtFields
        '
        Me.TxtFields.Location = New System.Drawing.Point(12, 12)
        Me.TxtFields.Name = "TxtFields"
        Me.TxtFields.Size = New System.Drawing.Size(447, 181)
        Me.TxtFields.TabIndex = 0
        '
        'BtnSend
        '
        Me.BtnSend.Location = New System.Drawing.Point(384, 199)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(75, 23)
        Me.BtnSend.TabIndex = 1
        Me.BtnSend.Text = "SendQuery"
        '
        'NoSQL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(471, 234)
        Me.Controls.Add(Me.BtnSend)
        Me.Controls.Add(Me.TxtFields)
        Me.Name = "NoSQL"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "NoSQL"
        CType(Me.TxtFields.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TxtFields As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents BtnSend As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
