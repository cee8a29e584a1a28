Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewProperties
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
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewProperties))
    Me.PropertyGridView = New DevExpress.XtraVerticalGrid.PropertyGridControl()
    Me.PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
    Me.ImageCollection1 = New DevExpress.Utils.ImageCollection(Me.components)
    Me.tvFiles = New DevExpress.XtraTreeList.TreeList()
    Me.TreeListColumn1 = New DevExpress.XtraTreeList.Columns.TreeListColumn()
    Me.tvColumnDescription = New DevExpress.XtraTreeList.Columns.TreeListColumn()
    CType(Me.PropertyGridView, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.tvFiles, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'PropertyGridView
    '
    Me.PropertyGridView.Location = New System.Drawing.Point(852, 12)
    Me.PropertyGridView.Name = "PropertyGridView"
    Me.PropertyGridView.Size = New System.Drawing.Size(387, 583)
    Me.PropertyGridView.TabIndex = 0
    '
    'PropertyDescriptionControl1
    '
    Me.PropertyDescriptionControl1.Location = New System.Drawing.Point(852, 601)
    Me.PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
    Me.PropertyDescriptionControl1.PropertyGrid = Me.PropertyGridView
    Me.PropertyDescriptionControl1.Size = New System.Drawing.Size(387, 100)
    Me.PropertyDescriptionControl1.TabIndex = 1
    Me.PropertyDescriptionControl1.TabStop = False
    '
    'ImageCollection1
    '
    Me.ImageCollection1.ImageStream = CType(resources.GetObject("ImageCollection1.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
    Me.ImageCollection1.InsertGalleryImage("alignbottomleft_16x16.png", "images/alignment/alignbottomleft_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/alignment/alignbottomleft_16x16.png"), 0)
    Me.ImageCollection1.Images.SetKeyName(0, "alignbottomleft_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("align_16x16.png", "images/alignment/align_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/alignment/align_16x16.png"), 1)
    Me.ImageCollection1.Images.SetKeyName(1, "align_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("snaptogrid_16x16.png", "images/alignment/snaptogrid_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/alignment/snaptogrid_16x16.png"), 2)
    Me.ImageCollection1.Images.SetKeyName(2, "snaptogrid_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("bo_trinh_duyet.png", "images/business%20objects/bo_trinh_duyet.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/business%20objects/bo_trinh_duyet.png"), 3)
    Me.ImageCollection1.Images.SetKeyName(3, "bo_trinh_duyet.png")
    Me.ImageCollection1.InsertGalleryImage("document_16x16.png", "images/business%20objects/document_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/business%20objects/document_16x16.png"), 4)
    Me.ImageCollection1.Images.SetKeyName(4, "document_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("idea_16x16.png", "images/business%20objects/idea_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/business%20objects/idea_16x16.png"), 5)
    Me.ImageCollection1.Images.SetKeyName(5, "idea_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("keywords_16x16.png", "images/business%20objects/keywords_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/business%20objects/keywords_16x16.png"), 6)
    Me.ImageCollection1.Images.SetKeyName(6, "keywords_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("blockdevice_16x16.png", "images/pdf/blockdevice_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/pdf/blockdevice_16x16.png"), 7)
    Me.ImageCollection1.Images.SetKeyName(7, "blockdevice_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("text_16x16.png", "images/edit/text_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/edit/text_16x16.png"), 8)
    Me.ImageCollection1.Images.SetKeyName(8, "text_16x16.png")
    Me.ImageCollection1.InsertGalleryImage("hyperlink_16x16.png", "images/text/hyperlink_16x16.png", DevExpress.Images.ImageResourceCache.Default.GetImage("images/text/hyperlink_16x16.png"), 9)
    Me.ImageCollection1.Images.SetKeyName(9, "hyperlink_16x16.png")
    Me.ImageCollection1.Images.SetKeyName(36, "CORE.ico")
    Me.ImageCollection1.Images.SetKeyName(37, "save.png")
    Me.ImageCollection1.Images.SetKeyName(38, "excel.png")
    Me.ImageCollection1.Images.SetKeyName(39, "V04.bmp")
    Me.ImageCollection1.Images.SetKeyName(40, "v05.png")
    Me.ImageCollection1.Images.SetKeyName(41, "1368396727_error.png")
    Me.ImageCollection1.Images.SetKeyName(42, "1368396704_bullet_delete.png")
    Me.ImageCollection1.Images.SetKeyName(43, "D05.bmp")
    '
    'tvFiles
    '
    Me.tvFiles.Appearance.FocusedRow.BackColor = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.FocusedRow.BackColor2 = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.FocusedRow.BorderColor = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.FocusedRow.Options.UseBackColor = True
    Me.tvFiles.Appearance.FocusedRow.Options.UseBorderColor = True
    Me.tvFiles.Appearance.SelectedRow.BackColor = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.SelectedRow.BackColor2 = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.SelectedRow.BorderColor = System.Drawing.Color.Transparent
    Me.tvFiles.Appearance.SelectedRow.Options.UseBackColor = True
    Me.tvFiles.Appearance.SelectedRow.Options.UseBorderColor = True
    Me.tvFiles.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {Me.TreeListColumn1, Me.tvColumnDescription})
    Me.tvFiles.Cursor = System.Windows.Forms.Cursors.Default
    Me.tvFiles.FixedLineWidth = 3
    Me.tvFiles.Location = New System.Drawing.Point(13, 12)
    Me.tvFiles.Margin = New System.Windows.Forms.Padding(4)
    Me.tvFiles.MinWidth = 30
    Me.tvFiles.Name = "tvFiles"
    Me.tvFiles.OptionsFilter.FilterMode = DevExpress.XtraTreeList.FilterMode.Smart
    Me.tvFiles.OptionsView.ShowAutoFilterRow = True
    Me.tvFiles.OptionsView.ShowColumns = False
    Me.tvFiles.OptionsView.ShowHorzLines = False
    Me.tvFiles.OptionsView.ShowIndicator = False
    Me.tvFiles.OptionsView.ShowVertLines = False
    Me.tvFiles.SelectImageList = Me.ImageCollection1
    Me.tvFiles.Size = New System.Drawing.Size(832, 689)
    Me.tvFiles.StateImageList = Me.ImageCollection1
    Me.tvFiles.TabIndex = 2
    Me.tvFiles.TreeLevelWidth = 27
    '
    'TreeListColumn1
    '
    Me.TreeListColumn1.Caption = "Connection"
    Me.TreeListColumn1.FieldName = "Connection"
    Me.TreeListColumn1.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.[Default]
    Me.TreeListColumn1.MinWidth = 78
    Me.TreeListColumn1.Name = "TreeListColumn1"
    Me.TreeListColumn1.OptionsColumn.AllowEdit = False
    Me.TreeListColumn1.OptionsColumn.AllowSort = False
    Me.TreeListColumn1.Visible = True
    Me.TreeListColumn1.VisibleIndex = 0
    Me.TreeListColumn1.Width = 112
    '
    'tvColumnDescription
    '
    Me.tvColumnDescription.Caption = "Table.Column"
    Me.tvColumnDescription.FieldName = "tvColumnDescription"
    Me.tvColumnDescription.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.[Default]
    Me.tvColumnDescription.MinWidth = 30
    Me.tvColumnDescription.Name = "tvColumnDescription"
    Me.tvColumnDescription.OptionsColumn.AllowEdit = False
    Me.tvColumnDescription.OptionsColumn.AllowFocus = False
    Me.tvColumnDescription.OptionsColumn.AllowSort = False
    Me.tvColumnDescription.Width = 112
    '
    'ViewProperties
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(1251, 707)
    Me.Controls.Add(Me.tvFiles)
    Me.Controls.Add(Me.PropertyDescriptionControl1)
    Me.Controls.Add(Me.PropertyGridView)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.Name = "ViewProperties"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "ViewProperties"
    CType(Me.PropertyGridView, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.tvFiles, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents PropertyGridView As DevExpress.XtraVerticalGrid.PropertyGridControl
  Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
  Friend WithEvents ImageCollection1 As DevExpress.Utils.ImageCollection
  Friend WithEvents tvFiles As DevExpress.XtraTreeList.TreeList
  Friend WithEvents TreeListColumn1 As DevExpress.XtraTreeList.Columns.TreeListColumn
  Friend WithEvents tvColumnDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
End Class
End Namespace
