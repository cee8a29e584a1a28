<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AddDatabaseFile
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
        PropertyGridDatabaseFile = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        LstChkTemplateReports = New DevExpress.XtraEditors.CheckedListBoxControl()
        GridControl1 = New DevExpress.XtraGrid.GridControl()
        GridView1 = New DevExpress.XtraGrid.Views.Grid.GridView()
        FieldToolbar = New DevExpress.XtraEditors.PanelControl()
        BtnInsertFieldBelow = New DevExpress.XtraEditors.SimpleButton()
        BtnInsertFieldAbove = New DevExpress.XtraEditors.SimpleButton()
        BtnRemoveField = New DevExpress.XtraEditors.SimpleButton()
        BtnAddField = New DevExpress.XtraEditors.SimpleButton()
        XtraScrollableControl1 = New DevExpress.XtraEditors.XtraScrollableControl()
        LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        BtnTest = New DevExpress.XtraEditors.SimpleButton()
        CType(PropertyGridDatabaseFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        SplitContainerControl1.SuspendLayout()
        CType(LstChkTemplateReports, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(GridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(FieldToolbar, System.ComponentModel.ISupportInitialize).BeginInit()
        FieldToolbar.SuspendLayout()
        XtraScrollableControl1.SuspendLayout()
        SuspendLayout()
        ' 
        ' PropertyGridDatabaseFile
        ' 
        PropertyGridDatabaseFile.BandsInterval = 1
        PropertyGridDatabaseFile.Cursor = Cursors.Default
        PropertyGridDatabaseFile.Dock = DockStyle.Top
        PropertyGridDatabaseFile.Location = New Point(0, 0)
        PropertyGridDatabaseFile.Margin = New Padding(2, 2, 2, 2)
        PropertyGridDatabaseFile.Name = "PropertyGridDatabaseFile"
        PropertyGridDatabaseFile.OptionsBehavior.PropertySort = DevExpress.XtraVerticalGrid.PropertySort.NoSort
        PropertyGridDatabaseFile.OptionsView.FixedLineWidth = 1
        PropertyGridDatabaseFile.Size = New Size(335, 298)
        PropertyGridDatabaseFile.TabIndex = 0
        ' 
        ' BtnFinish
        ' 
        BtnFinish.Location = New Point(625, 498)
        BtnFinish.Margin = New Padding(2, 2, 2, 2)
        BtnFinish.Name = "BtnFinish"
        BtnFinish.Size = New Size(74, 23)
        BtnFinish.TabIndex = 1
        BtnFinish.Text = "Finish"
        ' 
        ' SplitContainerControl1
        ' 
        SplitContainerControl1.Dock = DockStyle.Top
        SplitContainerControl1.Location = New Point(0, 0)
        SplitContainerControl1.Name = "SplitContainerControl1"
        ' 
        ' SplitContainerControl1.Panel1
        ' 
        SplitContainerControl1.Panel1.Controls.Add(LstChkTemplateReports)
        SplitContainerControl1.Panel1.Controls.Add(GridControl1)
        SplitContainerControl1.Panel1.Controls.Add(FieldToolbar)
        SplitContainerControl1.Panel1.Text = "Panel1"
        ' 
        ' SplitContainerControl1.Panel2
        ' 
        SplitContainerControl1.Panel2.Controls.Add(XtraScrollableControl1)
        SplitContainerControl1.Panel2.Controls.Add(PropertyDescriptionControl1)
        SplitContainerControl1.Panel2.Controls.Add(PropertyGridDatabaseFile)
        SplitContainerControl1.Panel2.Text = "Panel2"
        SplitContainerControl1.Size = New Size(710, 490)
        SplitContainerControl1.SplitterPosition = 365
        SplitContainerControl1.TabIndex = 3
        ' 
        ' LstChkTemplateReports
        ' 
        LstChkTemplateReports.CheckMode = DevExpress.XtraEditors.CheckMode.Single
        LstChkTemplateReports.CheckOnClick = True
        LstChkTemplateReports.Dock = DockStyle.Fill
        LstChkTemplateReports.Location = New Point(0, 0)
        LstChkTemplateReports.Name = "LstChkTemplateReports"
        LstChkTemplateReports.Size = New Size(365, 490)
        LstChkTemplateReports.SortOrder = SortOrder.Ascending
        LstChkTemplateReports.TabIndex = 8
        LstChkTemplateReports.Visible = False
        ' 
        ' GridControl1
        ' 
        GridControl1.Dock = DockStyle.Fill
        GridControl1.Location = New Point(0, 0)
        GridControl1.MainView = GridView1
        GridControl1.Name = "GridControl1"
        GridControl1.Size = New Size(365, 490)
        GridControl1.TabIndex = 7
        GridControl1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {GridView1})
        ' 
        ' GridView1
        ' 
        GridView1.GridControl = GridControl1
        GridView1.Name = "GridView1"
        GridView1.OptionsCustomization.AllowSort = False
        GridView1.OptionsView.ShowGroupPanel = False
        ' 
        ' FieldToolbar
        ' 
        FieldToolbar.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        FieldToolbar.Controls.Add(BtnInsertFieldBelow)
        FieldToolbar.Controls.Add(BtnInsertFieldAbove)
        FieldToolbar.Controls.Add(BtnRemoveField)
        FieldToolbar.Controls.Add(BtnAddField)
        FieldToolbar.Dock = DockStyle.Top
        FieldToolbar.Location = New Point(0, 0)
        FieldToolbar.Name = "FieldToolbar"
        FieldToolbar.Size = New Size(365, 32)
        FieldToolbar.TabIndex = 9
        ' 
        ' BtnInsertFieldBelow
        ' 
        BtnInsertFieldBelow.Location = New Point(88, 4)
        BtnInsertFieldBelow.Name = "BtnInsertFieldBelow"
        BtnInsertFieldBelow.Size = New Size(24, 24)
        BtnInsertFieldBelow.TabIndex = 3
        BtnInsertFieldBelow.ToolTip = "Insert Below"
        ' 
        ' BtnInsertFieldAbove
        ' 
        BtnInsertFieldAbove.Location = New Point(60, 4)
        BtnInsertFieldAbove.Name = "BtnInsertFieldAbove"
        BtnInsertFieldAbove.Size = New Size(24, 24)
        BtnInsertFieldAbove.TabIndex = 2
        BtnInsertFieldAbove.ToolTip = "Insert Above"
        ' 
        ' BtnRemoveField
        ' 
        BtnRemoveField.Location = New Point(32, 4)
        BtnRemoveField.Name = "BtnRemoveField"
        BtnRemoveField.Size = New Size(24, 24)
        BtnRemoveField.TabIndex = 1
        BtnRemoveField.ToolTip = "Remove"
        ' 
        ' BtnAddField
        ' 
        BtnAddField.Location = New Point(4, 4)
        BtnAddField.Name = "BtnAddField"
        BtnAddField.Size = New Size(24, 24)
        BtnAddField.TabIndex = 0
        BtnAddField.ToolTip = "Add"
        ' 
        ' XtraScrollableControl1
        ' 
        XtraScrollableControl1.Controls.Add(LabelControl1)
        XtraScrollableControl1.Dock = DockStyle.Fill
        XtraScrollableControl1.Location = New Point(0, 383)
        XtraScrollableControl1.Name = "XtraScrollableControl1"
        XtraScrollableControl1.Size = New Size(335, 107)
        XtraScrollableControl1.TabIndex = 2
        ' 
        ' LabelControl1
        ' 
        LabelControl1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        LabelControl1.Location = New Point(3, 5)
        LabelControl1.Name = "LabelControl1"
        LabelControl1.Size = New Size(326, 0)
        LabelControl1.TabIndex = 6
        ' 
        ' PropertyDescriptionControl1
        ' 
        PropertyDescriptionControl1.Dock = DockStyle.Top
        PropertyDescriptionControl1.Location = New Point(0, 298)
        PropertyDescriptionControl1.Margin = New Padding(2, 2, 2, 2)
        PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        PropertyDescriptionControl1.PropertyGrid = PropertyGridDatabaseFile
        PropertyDescriptionControl1.Size = New Size(335, 85)
        PropertyDescriptionControl1.TabIndex = 1
        PropertyDescriptionControl1.TabStop = False
        ' 
        ' SimpleButton1
        ' 
        SimpleButton1.Location = New Point(469, 498)
        SimpleButton1.Margin = New Padding(2, 2, 2, 2)
        SimpleButton1.Name = "SimpleButton1"
        SimpleButton1.Size = New Size(74, 23)
        SimpleButton1.TabIndex = 4
        SimpleButton1.Text = "Preview"
        ' 
        ' BtnTest
        ' 
        BtnTest.Location = New Point(547, 498)
        BtnTest.Margin = New Padding(2, 2, 2, 2)
        BtnTest.Name = "BtnTest"
        BtnTest.Size = New Size(74, 23)
        BtnTest.TabIndex = 5
        BtnTest.Text = "Test Import"
        ' 
        ' AddDatabaseFile
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(710, 532)
        Controls.Add(BtnTest)
        Controls.Add(SimpleButton1)
        Controls.Add(SplitContainerControl1)
        Controls.Add(BtnFinish)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        IconOptions.ShowIcon = False
        Margin = New Padding(2, 2, 2, 2)
        Name = "AddDatabaseFile"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Database File"
        CType(PropertyGridDatabaseFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        SplitContainerControl1.ResumeLayout(False)
        CType(LstChkTemplateReports, System.ComponentModel.ISupportInitialize).EndInit()
        CType(GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(GridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(FieldToolbar, System.ComponentModel.ISupportInitialize).EndInit()
        FieldToolbar.ResumeLayout(False)
        XtraScrollableControl1.ResumeLayout(False)
        ResumeLayout(False)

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
    Friend WithEvents FieldToolbar As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnAddField As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnRemoveField As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnInsertFieldAbove As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnInsertFieldBelow As DevExpress.XtraEditors.SimpleButton
End Class
