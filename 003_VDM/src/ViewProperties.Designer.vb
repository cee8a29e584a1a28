<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ViewProperties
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ViewProperties))
        PropertyGridView = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        ImageCollection1 = New DevExpress.Utils.ImageCollection(components)
        tvFiles = New DevExpress.XtraTreeList.TreeList()
        TreeListColumn1 = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        tvColumnDescription = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        CType(PropertyGridView, ComponentModel.ISupportInitialize).BeginInit()
        CType(ImageCollection1, ComponentModel.ISupportInitialize).BeginInit()
        CType(tvFiles, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PropertyGridView
        ' 
        PropertyGridView.Location = New Point(852, 12)
        PropertyGridView.Name = "PropertyGridView"
        PropertyGridView.Size = New Size(387, 583)
        PropertyGridView.TabIndex = 0
        ' 
        ' PropertyDescriptionControl1
        ' 
        PropertyDescriptionControl1.Location = New Point(852, 601)
        PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        PropertyDescriptionControl1.PropertyGrid = PropertyGridView
        PropertyDescriptionControl1.Size = New Size(387, 100)
        PropertyDescriptionControl1.TabIndex = 1
        PropertyDescriptionControl1.TabStop = False
        ' 
        ' ImageCollection1
        ' 
        ImageCollection1.ImageStream = CType(resources.GetObject("ImageCollection1.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        ImageCollection1.InsertGalleryImage("table_16x16.png", "images/toolbox%20items/table_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/toolbox%20items/table_16x16.png"), 0)
        ImageCollection1.Images.SetKeyName(0, "table_16x16.png")
        ImageCollection1.InsertGalleryImage("text2_16x16.png", "images/number%20formats/text2_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/number%20formats/text2_16x16.png"), 1)
        ImageCollection1.Images.SetKeyName(1, "text2_16x16.png")
        ImageCollection1.InsertGalleryImage("adateoccurring_16x16.png", "images/conditional%20formatting/adateoccurring_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/conditional%20formatting/adateoccurring_16x16.png"), 2)
        ImageCollection1.Images.SetKeyName(2, "adateoccurring_16x16.png")
        ImageCollection1.InsertGalleryImage("gettingstarted_16x16.png", "devav/actions/gettingstarted_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("devav/actions/gettingstarted_16x16.png"), 3)
        ImageCollection1.Images.SetKeyName(3, "gettingstarted_16x16.png")
        ImageCollection1.InsertGalleryImage("text_16x16.png", "images/function%20library/text_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/function%20library/text_16x16.png"), 4)
        ImageCollection1.Images.SetKeyName(4, "text_16x16.png")
        ImageCollection1.InsertGalleryImage("converttorange_16x16.png", "images/actions/converttorange_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/actions/converttorange_16x16.png"), 5)
        ImageCollection1.Images.SetKeyName(5, "converttorange_16x16.png")
        ImageCollection1.InsertGalleryImage("time_16x16.png", "office2013/scheduling/time_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("office2013/scheduling/time_16x16.png"), 6)
        ImageCollection1.Images.SetKeyName(6, "time_16x16.png")
        ImageCollection1.InsertGalleryImage("checkbuttons_16x16.png", "images/filter%20elements/checkbuttons_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/filter%20elements/checkbuttons_16x16.png"), 7)
        ImageCollection1.Images.SetKeyName(7, "checkbuttons_16x16.png")
        ImageCollection1.InsertGalleryImage("bopermission_16x16.png", "images/business%20objects/bopermission_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/business%20objects/bopermission_16x16.png"), 8)
        ImageCollection1.Images.SetKeyName(8, "bopermission_16x16.png")
        ImageCollection1.InsertGalleryImage("managedatasource_16x16.png", "images/data/managedatasource_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/data/managedatasource_16x16.png"), 9)
        ImageCollection1.Images.SetKeyName(9, "managedatasource_16x16.png")
        ImageCollection1.Images.SetKeyName(36, "selecttable_16x16.png")
        ImageCollection1.Images.SetKeyName(37, "database_16x16.png")
        ImageCollection1.Images.SetKeyName(38, "iconsetsymbols3_16x16.png")
        ImageCollection1.Images.SetKeyName(39, "deletedatasource_16x16.png")
        ImageCollection1.Images.SetKeyName(40, "cancel_16x16.png")
        ImageCollection1.Images.SetKeyName(41, "refreshallpivottable_16x16.png")
        ImageCollection1.Images.SetKeyName(42, "bofileattachment_16x16.png")
        ImageCollection1.Images.SetKeyName(43, "functionsum_16x16.png")
        ' 
        ' tvFiles
        ' 
        tvFiles.Appearance.FocusedRow.BackColor = Color.Transparent
        tvFiles.Appearance.FocusedRow.BackColor2 = Color.Transparent
        tvFiles.Appearance.FocusedRow.BorderColor = Color.Transparent
        tvFiles.Appearance.FocusedRow.Options.UseBackColor = True
        tvFiles.Appearance.FocusedRow.Options.UseBorderColor = True
        tvFiles.Appearance.SelectedRow.BackColor = Color.Transparent
        tvFiles.Appearance.SelectedRow.BackColor2 = Color.Transparent
        tvFiles.Appearance.SelectedRow.BorderColor = Color.Transparent
        tvFiles.Appearance.SelectedRow.Options.UseBackColor = True
        tvFiles.Appearance.SelectedRow.Options.UseBorderColor = True
        tvFiles.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {TreeListColumn1, tvColumnDescription})
        tvFiles.Cursor = Cursors.Default
        tvFiles.FixedLineWidth = 3
        tvFiles.Location = New Point(13, 12)
        tvFiles.Margin = New Padding(4)
        tvFiles.MinWidth = 30
        tvFiles.Name = "tvFiles"
        tvFiles.OptionsFilter.FilterMode = CType(4, DevExpress.XtraTreeList.FilterMode)
        tvFiles.OptionsView.ShowAutoFilterRow = True
        tvFiles.OptionsView.ShowColumns = False
        tvFiles.OptionsView.ShowHorzLines = False
        tvFiles.OptionsView.ShowIndicator = False
        tvFiles.OptionsView.ShowVertLines = False
        tvFiles.SelectImageList = ImageCollection1
        tvFiles.Size = New Size(832, 689)
        tvFiles.StateImageList = ImageCollection1
        tvFiles.TabIndex = 2
        tvFiles.TreeLevelWidth = 27
        ' 
        ' TreeListColumn1
        ' 
        TreeListColumn1.Caption = "Tables/Fields"
        TreeListColumn1.FieldName = "Tables"
        TreeListColumn1.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText
        TreeListColumn1.MinWidth = 78
        TreeListColumn1.Name = "TreeListColumn1"
        TreeListColumn1.OptionsColumn.AllowEdit = False
        TreeListColumn1.OptionsColumn.AllowSort = False
        TreeListColumn1.Visible = True
        TreeListColumn1.VisibleIndex = 0
        TreeListColumn1.Width = 112
        ' 
        ' tvColumnDescription
        ' 
        tvColumnDescription.Caption = "Description Filter"
        tvColumnDescription.FieldName = "tvColumnDescription"
        tvColumnDescription.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText
        tvColumnDescription.MinWidth = 30
        tvColumnDescription.Name = "tvColumnDescription"
        tvColumnDescription.OptionsColumn.AllowEdit = False
        tvColumnDescription.OptionsColumn.AllowFocus = False
        tvColumnDescription.OptionsColumn.AllowSort = False
        tvColumnDescription.Width = 112
        ' 
        ' ViewProperties
        ' 
        AutoScaleDimensions = New SizeF(9F, 19F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1251, 707)
        Controls.Add(tvFiles)
        Controls.Add(PropertyDescriptionControl1)
        Controls.Add(PropertyGridView)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "ViewProperties"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "ViewProperties"
        CType(PropertyGridView, ComponentModel.ISupportInitialize).EndInit()
        CType(ImageCollection1, ComponentModel.ISupportInitialize).EndInit()
        CType(tvFiles, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents PropertyGridView As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents ImageCollection1 As DevExpress.Utils.ImageCollection
    Friend WithEvents tvFiles As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TreeListColumn1 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents tvColumnDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
End Class
