Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CombinedExportForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        Me.LstControls = New DevExpress.XtraEditors.CheckedListBoxControl()
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnFinish
        '
        Me.BtnFinish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnFinish.Location = New System.Drawing.Point(12, 103)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(127, 23)
        Me.BtnFinish.TabIndex = 3
        Me.BtnFinish.Text = "Exportieren"
        '
        'LstControls
        '
        Me.LstControls.AllowDrop = True
        Me.LstControls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstControls.CheckOnClick = True
        Me.LstControls.IncrementalSearch = True
        Me.LstControls.Items.AddRange(New DevExpress.XtraEditors.Controls.CheckedListBoxItem() {New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Buchung", System.Windows.Forms.CheckState.Checked), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Maschine"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Lohn"), New DevExpress.XtraEditors.Controls.CheckedListBoxItem("Zulage")})
        Me.LstControls.Location = New System.Drawing.Point(12, 12)
        Me.LstControls.Name = "LstControls"
        Me.LstControls.Size = New System.Drawing.Size(127, 85)
        Me.LstControls.TabIndex = 2
        '
        'CombinedExportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(151, 138)
        Me.Controls.Add(Me.BtnFinish)
        Me.Controls.Add(Me.LstControls)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "CombinedExportForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Kombinierter Export"
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnFinish As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
End Class
End Namespace
