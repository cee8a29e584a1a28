<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddTable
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
        Me.lstTables = New DevExpress.XtraEditors.ListBoxControl()
        Me.btnAddTable = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtFilter = New DevExpress.XtraEditors.TextEdit()
        CType(Me.lstTables, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtFilter.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstTables
        '
        Me.lstTables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstTables.Location = New System.Drawing.Point(12, 42)
        Me.lstTables.Name = "lstTables"
        Me.lstTables.Size = New System.Drawing.Size(342, 366)
        Me.lstTables.TabIndex = 1
        '
        'btnAddTable
        '
        Me.btnAddTable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddTable.Location = New System.Drawing.Point(12, 416)
        Me.btnAddTable.Name = "btnAddTable"
        Me.btnAddTable.Size = New System.Drawing.Size(342, 23)
        Me.btnAddTable.TabIndex = 2
        Me.btnAddTable.Text = "Add Table"
        '
        'TxtFilter
        '
        Me.TxtFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtFilter.Location = New System.Drawing.Point(12, 12)
        Me.TxtFilter.Name = "TxtFilter"
        Me.TxtFilter.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.TxtFilter.Properties.NullValuePrompt = "Filter tables"
        Me.TxtFilter.Properties.NullValuePromptShowForEmptyValue = True
        Me.TxtFilter.Size = New System.Drawing.Size(342, 22)
        Me.TxtFilter.TabIndex = 0
        '
        'AddTable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(366, 446)
        Me.Controls.Add(Me.TxtFilter)
        Me.Controls.Add(Me.btnAddTable)
        Me.Controls.Add(Me.lstTables)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.IconOptions.ShowIcon = False
        Me.Name = "AddTable"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Add Table"
        CType(Me.lstTables, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtFilter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lstTables As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents btnAddTable As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TxtFilter As DevExpress.XtraEditors.TextEdit

End Class
