Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddDatabaseFile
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
        Me.PropertyGridDatabaseFile = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.LstChkTemplateReports = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.GridControl1 = New DevExpress.XtraGrid.GridControl()
        Me.GridView1 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.XtraScrollableControl1 = New DevExpress.XtraEditors.XtraScrollableControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnTest = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.PropertyGridDatabaseFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.LstChkTemplateReports, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraScrollableControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PropertyGridDatabaseFile
        '
        Me.PropertyGridDatabaseFile.BandsInterval = 1
        Me.PropertyGridDatabaseFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.PropertyGridDatabaseFile.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyGridDatabaseFile.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridDatabaseFile.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PropertyGridDatabaseFile.Name = "PropertyGridDatabaseFile"
        Me.PropertyGridDatabaseFile.OptionsBehavior.PropertySort = DevExpress.XtraVerticalGrid.PropertySort.NoSort
        Me.PropertyGridDatabaseFile.OptionsView.FixedLineWidth = 1
        Me.PropertyGridDatabaseFile.Size = New System.Drawing.Size(335, 298)
        Me.PropertyGridDatabaseFile.TabIndex = 0
        '
        'BtnFinish
        '
        Me.BtnFinish.Location = New System.Drawing.Point(625, 498)
        Me.BtnFinish.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(74, 23)
        Me.BtnFinish.TabIndex = 1
        Me.BtnFinish.Text = "Import File"
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.SplitContainerControl1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.LstChkTemplateReports)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.GridControl1)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.XtraScrollableControl1)
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.PropertyDescriptionControl1)
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.PropertyGridDatabaseFile)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(710, 490)
        Me.SplitContainerControl1.SplitterPosition = 365
        Me.SplitContainerControl1.TabIndex = 3
        '
        'LstChkTemplateReports
        '
        Me.LstChkTemplateReports.CheckMode = DevExpress.XtraEditors.CheckMode.[Single]
        Me.LstChkTemplateReports.CheckOnClick = True
        Me.LstChkTemplateReports.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstChkTemplateReports.Location = New System.Drawing.Point(0, 0)
        Me.LstChkTemplateReports.Name = "LstChkTemplateReports"
        Me.LstChkTemplateReports.Size = New System.Drawing.Size(365, 490)
        Me.LstChkTemplateReports.SortOrder = System.Windows.Forms.SortOrder.Ascending
        Me.LstChkTemplateReports.TabIndex = 8
        Me.LstChkTemplateReports.Visible = False
        '
        'GridControl1
        '
        Me.GridControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControl1.Location = New System.Drawing.Point(0, 0)
        Me.GridControl1.MainView = Me.GridView1
        Me.GridControl1.Name = "GridControl1"
        Me.GridControl1.Size = New System.Drawing.Size(365, 490)
        Me.GridControl1.TabIndex = 7
        Me.GridControl1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridView1})
        '
        'GridView1
        '
        Me.GridView1.GridControl = Me.GridControl1
        Me.GridView1.Name = "GridView1"
        Me.GridView1.OptionsCustomization.AllowSort = False
        Me.GridView1.OptionsView.ShowGroupPanel = False
        '
        'XtraScrollableControl1
        '
        Me.XtraScrollableControl1.Controls.Add(Me.LabelControl1)
        Me.XtraScrollableControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraScrollableControl1.Location = New System.Drawing.Point(0, 383)
        Me.XtraScrollableControl1.Name = "XtraScrollableControl1"
        Me.XtraScrollableControl1.Size = New System.Drawing.Size(335, 107)
        Me.XtraScrollableControl1.TabIndex = 2
        '
        'LabelControl1
        '
        Me.LabelControl1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.LabelControl1.Location = New System.Drawing.Point(3, 5)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(326, 0)
        Me.LabelControl1.TabIndex = 6
        '
        'PropertyDescriptionControl1
        '
        Me.PropertyDescriptionControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropertyDescriptionControl1.Location = New System.Drawing.Point(0, 298)
        Me.PropertyDescriptionControl1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        Me.PropertyDescriptionControl1.PropertyGrid = Me.PropertyGridDatabaseFile
        Me.PropertyDescriptionControl1.Size = New System.Drawing.Size(335, 85)
        Me.PropertyDescriptionControl1.TabIndex = 1
        Me.PropertyDescriptionControl1.TabStop = False
        '
        'SimpleButton1
        '
        Me.SimpleButton1.Location = New System.Drawing.Point(469, 498)
        Me.SimpleButton1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(74, 23)
        Me.SimpleButton1.TabIndex = 4
        Me.SimpleButton1.Text = "Add a Row"
        '
        'BtnTest
        '
        Me.BtnTest.Location = New System.Drawing.Point(547, 498)
        Me.BtnTest.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.BtnTest.Name = "BtnTest"
        Me.BtnTest.Size = New System.Drawing.Size(74, 23)
        Me.BtnTest.TabIndex = 5
        Me.BtnTest.Text = "Test File"
        '
        'AddDatabaseFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(710, 532)
        Me.Controls.Add(Me.BtnTest)
        Me.Controls.Add(Me.SimpleButton1)
        Me.Controls.Add(Me.SplitContainerControl1)
        Me.Controls.Add(Me.BtnFinish)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.IconOptions.ShowIcon = False
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "AddDatabaseFile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Import Secondary File"
        CType(Me.PropertyGridDatabaseFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        CType(Me.LstChkTemplateReports, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraScrollableControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PropertyGridDatabaseFile As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnFinish As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents GridControl1 As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents BtnTest As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents XtraScrollableControl1 As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents LstChkTemplateReports As DevExpress.XtraEditors.CheckedListBoxControl
End Class
End Namespace
