<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ViewParameterForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        LstValues = New DevExpress.XtraEditors.ListBoxControl()
        SplitContainerControl2 = New DevExpress.XtraEditors.SplitContainerControl()
        PropertyGridExecutions = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        BtnOkay = New DevExpress.XtraEditors.SimpleButton()
        BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        CType(PanelControl1, ComponentModel.ISupportInitialize).BeginInit()
        PanelControl1.SuspendLayout()
        CType(SplitContainerControl1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainerControl1.SuspendLayout()
        CType(LstValues, ComponentModel.ISupportInitialize).BeginInit()
        CType(SplitContainerControl2, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainerControl2.SuspendLayout()
        CType(PropertyGridExecutions, ComponentModel.ISupportInitialize).BeginInit()
        CType(PanelControl2, ComponentModel.ISupportInitialize).BeginInit()
        PanelControl2.SuspendLayout()
        SuspendLayout()
        ' 
        ' PanelControl1
        ' 
        PanelControl1.Controls.Add(SplitContainerControl1)
        PanelControl1.Dock = DockStyle.Fill
        PanelControl1.Location = New Point(0, 0)
        PanelControl1.Name = "PanelControl1"
        PanelControl1.Size = New Size(592, 330)
        PanelControl1.TabIndex = 2
        ' 
        ' SplitContainerControl1
        ' 
        SplitContainerControl1.Dock = DockStyle.Fill
        SplitContainerControl1.IsSplitterFixed = True
        SplitContainerControl1.Location = New Point(2, 2)
        SplitContainerControl1.Name = "SplitContainerControl1"
        ' 
        ' SplitContainerControl1.Panel1
        ' 
        SplitContainerControl1.Panel1.Controls.Add(LstValues)
        SplitContainerControl1.Panel1.Text = "Panel1"
        ' 
        ' SplitContainerControl1.Panel2
        ' 
        SplitContainerControl1.Panel2.Controls.Add(SplitContainerControl2)
        SplitContainerControl1.Panel2.Text = "Panel2"
        SplitContainerControl1.Size = New Size(588, 326)
        SplitContainerControl1.SplitterPosition = 237
        SplitContainerControl1.TabIndex = 0
        SplitContainerControl1.Text = "SplitContainerControl1"
        ' 
        ' LstValues
        ' 
        LstValues.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LstValues.Cursor = Cursors.Default
        LstValues.Location = New Point(10, 10)
        LstValues.MinimumSize = New Size(221, 251)
        LstValues.Name = "LstValues"
        LstValues.Padding = New Padding(0, 5, 0, 0)
        LstValues.Size = New Size(221, 312)
        LstValues.TabIndex = 0
        ' 
        ' SplitContainerControl2
        ' 
        SplitContainerControl2.Dock = DockStyle.Fill
        SplitContainerControl2.Horizontal = False
        SplitContainerControl2.Location = New Point(0, 0)
        SplitContainerControl2.Name = "SplitContainerControl2"
        ' 
        ' SplitContainerControl2.Panel1
        ' 
        SplitContainerControl2.Panel1.Controls.Add(PropertyGridExecutions)
        SplitContainerControl2.Panel1.Text = "Panel1"
        ' 
        ' SplitContainerControl2.Panel2
        ' 
        SplitContainerControl2.Panel2.Controls.Add(PropertyDescriptionControl1)
        SplitContainerControl2.Panel2.Text = "Panel2"
        SplitContainerControl2.Size = New Size(341, 326)
        SplitContainerControl2.SplitterPosition = 230
        SplitContainerControl2.TabIndex = 0
        SplitContainerControl2.Text = "SplitContainerControl2"
        ' 
        ' PropertyGridExecutions
        ' 
        PropertyGridExecutions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PropertyGridExecutions.Cursor = Cursors.Default
        PropertyGridExecutions.Location = New Point(12, 10)
        PropertyGridExecutions.Name = "PropertyGridExecutions"
        PropertyGridExecutions.Size = New Size(319, 220)
        PropertyGridExecutions.TabIndex = 0
        ' 
        ' PropertyDescriptionControl1
        ' 
        PropertyDescriptionControl1.Dock = DockStyle.Fill
        PropertyDescriptionControl1.Location = New Point(0, 0)
        PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        PropertyDescriptionControl1.Size = New Size(341, 86)
        PropertyDescriptionControl1.TabIndex = 0
        PropertyDescriptionControl1.TabStop = False
        ' 
        ' PanelControl2
        ' 
        PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        PanelControl2.Controls.Add(BtnOkay)
        PanelControl2.Controls.Add(BtnCancel)
        PanelControl2.Dock = DockStyle.Bottom
        PanelControl2.Location = New Point(0, 330)
        PanelControl2.Name = "PanelControl2"
        PanelControl2.Size = New Size(592, 35)
        PanelControl2.TabIndex = 3
        ' 
        ' BtnOkay
        ' 
        BtnOkay.Location = New Point(421, 6)
        BtnOkay.Name = "BtnOkay"
        BtnOkay.Size = New Size(75, 23)
        BtnOkay.TabIndex = 1
        BtnOkay.Text = "OK"
        ' 
        ' BtnCancel
        ' 
        BtnCancel.DialogResult = DialogResult.Cancel
        BtnCancel.Location = New Point(502, 6)
        BtnCancel.Name = "BtnCancel"
        BtnCancel.Size = New Size(75, 23)
        BtnCancel.TabIndex = 0
        BtnCancel.Text = "Cancel"
        ' 
        ' ViewParameterForm
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(592, 365)
        Controls.Add(PanelControl1)
        Controls.Add(PanelControl2)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "ViewParameterForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "SchedulerExecutionForm"
        CType(PanelControl1, ComponentModel.ISupportInitialize).EndInit()
        PanelControl1.ResumeLayout(False)
        CType(SplitContainerControl1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainerControl1.ResumeLayout(False)
        CType(LstValues, ComponentModel.ISupportInitialize).EndInit()
        CType(SplitContainerControl2, ComponentModel.ISupportInitialize).EndInit()
        SplitContainerControl2.ResumeLayout(False)
        CType(PropertyGridExecutions, ComponentModel.ISupportInitialize).EndInit()
        CType(PanelControl2, ComponentModel.ISupportInitialize).EndInit()
        PanelControl2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents LstValues As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents SplitContainerControl2 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PropertyGridExecutions As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnOkay As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
End Class
