Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRPublish
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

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
        Dim TableLayoutTemplate1 As DevExpress.XtraEditors.TableLayout.ItemTemplateBase = New DevExpress.XtraEditors.TableLayout.ItemTemplateBase()
        Dim TableColumnDefinition3 As DevExpress.XtraEditors.TableLayout.TableColumnDefinition = New DevExpress.XtraEditors.TableLayout.TableColumnDefinition()
        Dim TableColumnDefinition4 As DevExpress.XtraEditors.TableLayout.TableColumnDefinition = New DevExpress.XtraEditors.TableLayout.TableColumnDefinition()
        Dim TemplatedItemElement1 As DevExpress.XtraEditors.TableLayout.TemplatedItemElement = New DevExpress.XtraEditors.TableLayout.TemplatedItemElement()
        Dim TemplatedItemElement2 As DevExpress.XtraEditors.TableLayout.TemplatedItemElement = New DevExpress.XtraEditors.TableLayout.TemplatedItemElement()
        Dim TableRowDefinition1 As DevExpress.XtraEditors.TableLayout.TableRowDefinition = New DevExpress.XtraEditors.TableLayout.TableRowDefinition()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WRPublish))
        Dim TableLayoutTemplate2 As DevExpress.XtraEditors.TableLayout.ItemTemplateBase = New DevExpress.XtraEditors.TableLayout.ItemTemplateBase()
        Dim TableColumnDefinition1 As DevExpress.XtraEditors.TableLayout.TableColumnDefinition = New DevExpress.XtraEditors.TableLayout.TableColumnDefinition()
        Dim TableColumnDefinition2 As DevExpress.XtraEditors.TableLayout.TableColumnDefinition = New DevExpress.XtraEditors.TableLayout.TableColumnDefinition()
        Dim TemplatedItemElement3 As DevExpress.XtraEditors.TableLayout.TemplatedItemElement = New DevExpress.XtraEditors.TableLayout.TemplatedItemElement()
        Dim TemplatedItemElement4 As DevExpress.XtraEditors.TableLayout.TemplatedItemElement = New DevExpress.XtraEditors.TableLayout.TemplatedItemElement()
        Dim TableRowDefinition2 As DevExpress.XtraEditors.TableLayout.TableRowDefinition = New DevExpress.XtraEditors.TableLayout.TableRowDefinition()
        Me.ChkListBoxConnections = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.BtnSelectViews = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnUpload = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageWROptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.GrpConnections = New DevExpress.XtraEditors.GroupControl()
        Me.GrpViews = New DevExpress.XtraEditors.GroupControl()
        Me.ChkListBoxViews = New DevExpress.XtraEditors.CheckedListBoxControl()
        CType(Me.ChkListBoxConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel1.SuspendLayout()
        CType(Me.SplitContainerControl1.Panel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel2.SuspendLayout()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.GrpConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpConnections.SuspendLayout()
        CType(Me.GrpViews, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpViews.SuspendLayout()
        CType(Me.ChkListBoxViews, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ChkListBoxConnections
        '
        Me.ChkListBoxConnections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkListBoxConnections.ItemHeight = 30
        Me.ChkListBoxConnections.Location = New System.Drawing.Point(2, 23)
        Me.ChkListBoxConnections.Name = "ChkListBoxConnections"
        Me.ChkListBoxConnections.Size = New System.Drawing.Size(265, 480)
        Me.ChkListBoxConnections.TabIndex = 0
        TableColumnDefinition3.Length.Value = 292.0R
        TableColumnDefinition4.Length.Value = 134.0R
        TableLayoutTemplate1.Columns.Add(TableColumnDefinition3)
        TableLayoutTemplate1.Columns.Add(TableColumnDefinition4)
        TemplatedItemElement1.ColumnIndex = 1
        TemplatedItemElement1.FieldName = Nothing
        TemplatedItemElement1.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft
        TemplatedItemElement1.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze
        TemplatedItemElement1.Text = ""
        TemplatedItemElement1.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter
        TemplatedItemElement2.FieldName = ""
        TemplatedItemElement2.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter
        TemplatedItemElement2.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze
        TemplatedItemElement2.Text = "TemplatedItemElement2"
        TemplatedItemElement2.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft
        TemplatedItemElement2.TextLocation = New System.Drawing.Point(5, 0)
        TableLayoutTemplate1.Elements.Add(TemplatedItemElement1)
        TableLayoutTemplate1.Elements.Add(TemplatedItemElement2)
        TableLayoutTemplate1.Name = "WRPublish"
        TableRowDefinition1.Length.Value = 100.0R
        TableLayoutTemplate1.Rows.Add(TableRowDefinition1)
        Me.ChkListBoxConnections.Templates.Add(TableLayoutTemplate1)
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.BtnSelectViews, Me.BtnUpload})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 3
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RbnPageWROptions})
        Me.RibbonControl1.Size = New System.Drawing.Size(941, 158)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        '
        'BtnSelectViews
        '
        Me.BtnSelectViews.Caption = "Select Views"
        Me.BtnSelectViews.Id = 1
        Me.BtnSelectViews.ImageOptions.SvgImage = CType(resources.GetObject("BtnSelectViews.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnSelectViews.Name = "BtnSelectViews"
        Me.BtnSelectViews.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        '
        'BtnUpload
        '
        Me.BtnUpload.Caption = "Upload"
        Me.BtnUpload.Id = 2
        Me.BtnUpload.ImageOptions.SvgImage = CType(resources.GetObject("BtnUpload.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnUpload.Name = "BtnUpload"
        Me.BtnUpload.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        '
        'RbnPageWROptions
        '
        Me.RbnPageWROptions.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RbnPageWROptions.Name = "RbnPageWROptions"
        Me.RbnPageWROptions.Text = "Processes"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.AllowTextClipping = False
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BtnSelectViews)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BtnUpload)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Options"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 639)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(941, 24)
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl1.Location = New System.Drawing.Point(0, 158)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.GrpConnections)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.GrpViews)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(941, 505)
        Me.SplitContainerControl1.SplitterPosition = 269
        Me.SplitContainerControl1.TabIndex = 1
        '
        'GrpConnections
        '
        Me.GrpConnections.Controls.Add(Me.ChkListBoxConnections)
        Me.GrpConnections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpConnections.Location = New System.Drawing.Point(0, 0)
        Me.GrpConnections.Name = "GrpConnections"
        Me.GrpConnections.Size = New System.Drawing.Size(269, 505)
        Me.GrpConnections.TabIndex = 2
        Me.GrpConnections.Text = "Connections"
        '
        'GrpViews
        '
        Me.GrpViews.Controls.Add(Me.ChkListBoxViews)
        Me.GrpViews.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpViews.Location = New System.Drawing.Point(0, 0)
        Me.GrpViews.Name = "GrpViews"
        Me.GrpViews.Size = New System.Drawing.Size(662, 505)
        Me.GrpViews.TabIndex = 1
        Me.GrpViews.Text = "Options"
        '
        'ChkListBoxViews
        '
        Me.ChkListBoxViews.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkListBoxViews.ItemHeight = 30
        Me.ChkListBoxViews.Location = New System.Drawing.Point(2, 23)
        Me.ChkListBoxViews.Name = "ChkListBoxViews"
        Me.ChkListBoxViews.Size = New System.Drawing.Size(658, 480)
        Me.ChkListBoxViews.TabIndex = 1
        TableColumnDefinition1.Length.Value = 292.0R
        TableColumnDefinition2.Length.Value = 134.0R
        TableLayoutTemplate2.Columns.Add(TableColumnDefinition1)
        TableLayoutTemplate2.Columns.Add(TableColumnDefinition2)
        TemplatedItemElement3.ColumnIndex = 1
        TemplatedItemElement3.FieldName = Nothing
        TemplatedItemElement3.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter
        TemplatedItemElement3.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze
        TemplatedItemElement3.Text = ""
        TemplatedItemElement3.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter
        TemplatedItemElement4.FieldName = ""
        TemplatedItemElement4.ImageOptions.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleCenter
        TemplatedItemElement4.ImageOptions.ImageScaleMode = DevExpress.XtraEditors.TileItemImageScaleMode.Squeeze
        TemplatedItemElement4.Text = ""
        TemplatedItemElement4.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.MiddleLeft
        TemplatedItemElement4.TextLocation = New System.Drawing.Point(5, 0)
        TableLayoutTemplate2.Elements.Add(TemplatedItemElement3)
        TableLayoutTemplate2.Elements.Add(TemplatedItemElement4)
        TableLayoutTemplate2.Name = "WRPublish"
        TableRowDefinition2.Length.Value = 100.0R
        TableLayoutTemplate2.Rows.Add(TableRowDefinition2)
        Me.ChkListBoxViews.Templates.Add(TableLayoutTemplate2)
        '
        'WRPublish
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(941, 663)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.SplitContainerControl1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Name = "WRPublish"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Upload Reports - VDM"
        CType(Me.ChkListBoxConnections, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SplitContainerControl1.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel1.ResumeLayout(False)
        CType(Me.SplitContainerControl1.Panel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        CType(Me.GrpConnections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpConnections.ResumeLayout(False)
        CType(Me.GrpViews, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpViews.ResumeLayout(False)
        CType(Me.ChkListBoxViews, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ChkListBoxConnections As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RbnPageWROptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents ChkListBoxViews As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents BtnSelectViews As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnUpload As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents GrpConnections As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GrpViews As DevExpress.XtraEditors.GroupControl
End Class
End Namespace
