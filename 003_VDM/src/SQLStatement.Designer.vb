<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SQLStatement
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
        txtSQLStatement = New DevExpress.XtraRichEdit.RichEditControl()
        SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        txtSQLStatementSummary = New DevExpress.XtraRichEdit.RichEditControl()
        LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        CType(SplitContainerControl1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainerControl1.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtSQLStatement
        ' 
        txtSQLStatement.Dock = DockStyle.Fill
        txtSQLStatement.Location = New Point(0, 13)
        txtSQLStatement.Name = "txtSQLStatement"
        txtSQLStatement.ReadOnly = True
        txtSQLStatement.Size = New Size(1266, 414)
        txtSQLStatement.TabIndex = 0
        ' 
        ' SplitContainerControl1
        ' 
        SplitContainerControl1.Dock = DockStyle.Fill
        SplitContainerControl1.Horizontal = False
        SplitContainerControl1.Location = New Point(0, 0)
        SplitContainerControl1.Name = "SplitContainerControl1"
        ' 
        ' SplitContainerControl1.Panel1
        ' 
        SplitContainerControl1.Panel1.Controls.Add(txtSQLStatement)
        SplitContainerControl1.Panel1.Controls.Add(LabelControl1)
        SplitContainerControl1.Panel1.Text = "Panel1"
        ' 
        ' SplitContainerControl1.Panel2
        ' 
        SplitContainerControl1.Panel2.Controls.Add(txtSQLStatementSummary)
        SplitContainerControl1.Panel2.Controls.Add(LabelControl2)
        SplitContainerControl1.Panel2.Text = "Panel2"
        SplitContainerControl1.Size = New Size(1266, 685)
        SplitContainerControl1.SplitterPosition = 427
        SplitContainerControl1.TabIndex = 1
        SplitContainerControl1.Text = "SplitContainerControl1"
        ' 
        ' LabelControl1
        ' 
        LabelControl1.Appearance.Options.UseTextOptions = True
        LabelControl1.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        LabelControl1.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        LabelControl1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LabelControl1.Dock = DockStyle.Top
        LabelControl1.Location = New Point(0, 0)
        LabelControl1.Name = "LabelControl1"
        LabelControl1.Size = New Size(1266, 13)
        LabelControl1.TabIndex = 1
        LabelControl1.Text = "Detail SQL Query"
        ' 
        ' txtSQLStatementSummary
        ' 
        txtSQLStatementSummary.Dock = DockStyle.Fill
        txtSQLStatementSummary.Location = New Point(0, 13)
        txtSQLStatementSummary.Name = "txtSQLStatementSummary"
        txtSQLStatementSummary.ReadOnly = True
        txtSQLStatementSummary.Size = New Size(1266, 240)
        txtSQLStatementSummary.TabIndex = 1
        ' 
        ' LabelControl2
        ' 
        LabelControl2.Appearance.Options.UseTextOptions = True
        LabelControl2.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        LabelControl2.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        LabelControl2.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LabelControl2.Dock = DockStyle.Top
        LabelControl2.Location = New Point(0, 0)
        LabelControl2.Name = "LabelControl2"
        LabelControl2.Size = New Size(1266, 13)
        LabelControl2.TabIndex = 2
        LabelControl2.Text = "Summary SQL Query"
        ' 
        ' SQLStatement
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1266, 685)
        Controls.Add(SplitContainerControl1)
        Name = "SQLStatement"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "SQL Statement"
        CType(SplitContainerControl1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainerControl1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents txtSQLStatement As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents txtSQLStatementSummary As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
End Class
