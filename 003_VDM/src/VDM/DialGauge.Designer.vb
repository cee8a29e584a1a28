Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialGauge
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GaugeTitle = New System.Windows.Forms.Label()
        Me.GaugeTitle2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'GaugeTitle
        '
        Me.GaugeTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GaugeTitle.Location = New System.Drawing.Point(0, 0)
        Me.GaugeTitle.Name = "GaugeTitle"
        Me.GaugeTitle.Size = New System.Drawing.Size(298, 25)
        Me.GaugeTitle.TabIndex = 0
        Me.GaugeTitle.Text = "GaugeTitle"
        Me.GaugeTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GaugeTitle2
        '
        Me.GaugeTitle2.BackColor = System.Drawing.Color.Transparent
        Me.GaugeTitle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GaugeTitle2.Location = New System.Drawing.Point(12, 0)
        Me.GaugeTitle2.Name = "GaugeTitle2"
        Me.GaugeTitle2.Size = New System.Drawing.Size(298, 25)
        Me.GaugeTitle2.TabIndex = 1
        Me.GaugeTitle2.Text = "GaugeTitle2"
        Me.GaugeTitle2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GaugeTitle2.Visible = False
        '
        'DialGauge
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Controls.Add(Me.GaugeTitle2)
        Me.Controls.Add(Me.GaugeTitle)
        Me.Name = "DialGauge"
        Me.Size = New System.Drawing.Size(325, 325)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GaugeTitle As Label
    Friend WithEvents GaugeTitle2 As Label
End Class
End Namespace
