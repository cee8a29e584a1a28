Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VDMExpressionInputBox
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VDMExpressionInputBox))
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.lblProfiles = New DevExpress.XtraEditors.LabelControl()
        Me.cmbProfiles = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.btnCreate = New DevExpress.XtraEditors.SimpleButton()
        Me.cmbDataType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtInput = New DevExpress.XtraEditors.TextEdit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        CType(Me.cmbProfiles.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbDataType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtInput.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.lblProfiles)
        Me.PanelControl1.Controls.Add(Me.cmbProfiles)
        Me.PanelControl1.Controls.Add(Me.btnCreate)
        Me.PanelControl1.Controls.Add(Me.cmbDataType)
        Me.PanelControl1.Controls.Add(Me.txtInput)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(220, 137)
        Me.PanelControl1.TabIndex = 0
        '
        'lblProfiles
        '
        Me.lblProfiles.Location = New System.Drawing.Point(12, 64)
        Me.lblProfiles.Name = "lblProfiles"
        Me.lblProfiles.Size = New System.Drawing.Size(54, 13)
        Me.lblProfiles.TabIndex = 4
        Me.lblProfiles.Text = "Profile(s):"
        '
        'cmbProfiles
        '
        Me.cmbProfiles.Location = New System.Drawing.Point(12, 83)
        Me.cmbProfiles.Name = "cmbProfiles"
        Me.cmbProfiles.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbProfiles.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.cmbProfiles.Size = New System.Drawing.Size(197, 20)
        Me.cmbProfiles.TabIndex = 3
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(12, 109)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(197, 23)
        Me.btnCreate.TabIndex = 2
        Me.btnCreate.Text = "Create"
        '
        'cmbDataType
        '
        Me.cmbDataType.Location = New System.Drawing.Point(12, 37)
        Me.cmbDataType.Name = "cmbDataType"
        Me.cmbDataType.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbDataType.Properties.Items.AddRange(New Object() {"Text", "VarCharDate", "Date", "Dollars", "Cents", "Integer", "Years", "Months", "Days", "Percentage", "Number"})
        Me.cmbDataType.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.cmbDataType.Size = New System.Drawing.Size(197, 20)
        Me.cmbDataType.TabIndex = 1
        '
        'txtInput
        '
        Me.txtInput.Location = New System.Drawing.Point(12, 12)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(197, 20)
        Me.txtInput.TabIndex = 0
        '
        'VDMExpressionInputBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(220, 137)
        Me.Controls.Add(Me.PanelControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "VDMExpressionInputBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Enter the value for your new variable"
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        Me.PanelControl1.PerformLayout()
        CType(Me.cmbProfiles.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbDataType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtInput.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents txtInput As DevExpress.XtraEditors.TextEdit
    Friend WithEvents cmbDataType As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents btnCreate As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblProfiles As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbProfiles As DevExpress.XtraEditors.ComboBoxEdit
End Class
End Namespace
