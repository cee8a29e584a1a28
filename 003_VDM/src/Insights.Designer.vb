' The form's controls: each one that Insights' files declare and use is created here, given its name and caption,
' and placed as the code shows it: the ribbon's layout, group, page and control commands, the print preview page
' that a finished-report pane shows, the status text, the nav bar of pages on the left and the page frame.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroupPages As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents BtnAddPage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavigationPage1 As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PopupMenuPages As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnRenamePage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddDetailGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddSummaryGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddPivotGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddChart As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddGauge As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddVisualization As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddFinishedReport As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupControls As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LstTemplates As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnTemplate1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTemplate5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OpenFileDialogInsights As OpenFileDialog
    Friend WithEvents BtnDeletePage As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarControlInsights As DevExpress.XtraNavBar.NavBarControl
    Friend WithEvents NavigationPaneInsights As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents BtnAddGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRenameGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroups As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents TxtStatus As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents BtnDeleteGroup As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnSelectData As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnOpen As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageGroupInsightsOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnSaveAs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnReturnToMain As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPrintPreview As DevExpress.XtraBars.BarButtonItem

    Private Sub InitializeComponent()
        Me.RibbonControl = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnPageGroupInsightsOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroups = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroupPages = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroupControls = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPage2 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.TxtStatus = New DevExpress.XtraBars.BarStaticItem()
        Me.PrintPreviewStaticItem1 = New DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem()
        Me.DocumentViewerRibbonController1 = New DevExpress.XtraPrinting.Preview.DocumentViewerRibbonController()
        Me.LstTemplates = New DevExpress.XtraBars.BarSubItem()
        Me.PopupMenuPages = New DevExpress.XtraBars.PopupMenu()
        Me.SvgImageCollection1 = New DevExpress.Utils.SvgImageCollection()
        Me.SVGCollectionDatatypes = New DevExpress.Utils.SvgImageCollection()
        Me.NavBarControlInsights = New DevExpress.XtraNavBar.NavBarControl()
        Me.NavigationPaneInsights = New DevExpress.XtraBars.Navigation.NavigationFrame()

        Me.RibbonControl.BeginInit()
        Me.RibbonControl.Name = "RibbonControl"
        Me.RibbonControl.StatusBar = Me.RibbonStatusBar
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "Insights"
        Me.RibbonControl.Pages.Add(Me.RibbonPage1)
        Me.RbnPageGroupInsightsOptions.Name = "RbnPageGroupInsightsOptions"
        Me.RbnPageGroupInsightsOptions.Text = "Layout"
        Me.RibbonPageGroups.Name = "RibbonPageGroups"
        Me.RibbonPageGroups.Text = "Groups"
        Me.RibbonPageGroupPages.Name = "RibbonPageGroupPages"
        Me.RibbonPageGroupPages.Text = "Pages"
        Me.RibbonPageGroupControls.Name = "RibbonPageGroupControls"
        Me.RibbonPageGroupControls.Text = "Controls"
        Me.RibbonPage1.Groups.Add(Me.RbnPageGroupInsightsOptions)
        Me.RibbonPage1.Groups.Add(Me.RibbonPageGroups)
        Me.RibbonPage1.Groups.Add(Me.RibbonPageGroupPages)
        Me.RibbonPage1.Groups.Add(Me.RibbonPageGroupControls)
        Me.BtnNewLayout = RibbonButton("BtnNewLayout", "New", Me.RbnPageGroupInsightsOptions)
        Me.BtnOpen = RibbonButton("BtnOpen", "Open", Me.RbnPageGroupInsightsOptions)
        Me.BtnSave = RibbonButton("BtnSave", "Save", Me.RbnPageGroupInsightsOptions)
        Me.BtnSaveAs = RibbonButton("BtnSaveAs", "Save As", Me.RbnPageGroupInsightsOptions)
        Me.BtnReturnToMain = RibbonButton("BtnReturnToMain", "Return To Main", Me.RbnPageGroupInsightsOptions)
        Me.BtnAddGroup = RibbonButton("BtnAddGroup", "Add Group", Me.RibbonPageGroups)
        Me.BtnRenameGroup = RibbonButton("BtnRenameGroup", "Rename Group", Me.RibbonPageGroups)
        Me.BtnDeleteGroup = RibbonButton("BtnDeleteGroup", "Delete Group", Me.RibbonPageGroups)
        Me.BtnAddPage = RibbonButton("BtnAddPage", "Add Page", Me.RibbonPageGroupPages)
        Me.BtnRenamePage = RibbonButton("BtnRenamePage", "Rename Page", Me.RibbonPageGroupPages)
        Me.BtnDeletePage = RibbonButton("BtnDeletePage", "Delete Page", Me.RibbonPageGroupPages)
        Me.LstTemplates.Name = "LstTemplates"
        Me.LstTemplates.Caption = "Templates"
        Me.RibbonControl.Items.Add(Me.LstTemplates)
        Me.RibbonPageGroupPages.ItemLinks.Add(Me.LstTemplates)
        Me.BtnTemplate2 = RibbonButton("BtnTemplate2", "Top and Bottom", Nothing)
        Me.BtnTemplate3 = RibbonButton("BtnTemplate3", "Top, Bottom Left and Right", Nothing)
        Me.BtnTemplate4 = RibbonButton("BtnTemplate4", "Top Left and Right, Bottom", Nothing)
        Me.BtnTemplate5 = RibbonButton("BtnTemplate5", "Four Quarters", Nothing)
        Me.LstTemplates.AddItems({Me.BtnTemplate2, Me.BtnTemplate3, Me.BtnTemplate4, Me.BtnTemplate5})
        Me.BtnAddDetailGrid = RibbonButton("BtnAddDetailGrid", "Detail Grid", Me.RibbonPageGroupControls)
        Me.BtnAddSummaryGrid = RibbonButton("BtnAddSummaryGrid", "Summary Grid", Me.RibbonPageGroupControls)
        Me.BtnAddPivotGrid = RibbonButton("BtnAddPivotGrid", "Pivot Grid", Me.RibbonPageGroupControls)
        Me.BtnAddChart = RibbonButton("BtnAddChart", "Chart", Me.RibbonPageGroupControls)
        Me.BtnAddGauge = RibbonButton("BtnAddGauge", "Gauge", Me.RibbonPageGroupControls)
        Me.BtnAddVisualization = RibbonButton("BtnAddVisualization", "Visualization", Me.RibbonPageGroupControls)
        Me.BtnAddFinishedReport = RibbonButton("BtnAddFinishedReport", "Finished Report", Me.RibbonPageGroupControls)
        Me.BtnSelectData = RibbonButton("BtnSelectData", "Select Data", Me.RibbonPageGroupControls)
        Me.BtnPrintPreview = RibbonButton("BtnPrintPreview", "Print Preview", Me.RibbonPageGroupControls)
        ' A right click on a pane offers the controls that can go into it.
        Me.PopupMenuPages.Ribbon = Me.RibbonControl
        Me.PopupMenuPages.AddItems({Me.BtnAddDetailGrid, Me.BtnAddSummaryGrid, Me.BtnAddPivotGrid, Me.BtnAddChart, Me.BtnAddVisualization, Me.BtnAddFinishedReport})

        ' The print preview page, shown while a finished-report pane is on show.
        Me.RibbonPage2.Name = "RibbonPage2"
        Me.RibbonPage2.Text = "Print Preview"
        Me.RibbonPage2.Visible = False
        Me.RibbonControl.Pages.Add(Me.RibbonPage2)
        Me.PrintPreviewRibbonPageGroup1 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup2 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup3 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup4 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup5 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup6 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup7 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Me.PrintPreviewRibbonPageGroup8 = New DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup()
        Dim kinds = {DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Document, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Print,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.PageSetup, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Navigation,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Zoom, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Background,
                     DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Export, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroupKind.Close}
        Dim groups = {Me.PrintPreviewRibbonPageGroup1, Me.PrintPreviewRibbonPageGroup2, Me.PrintPreviewRibbonPageGroup3, Me.PrintPreviewRibbonPageGroup4,
                      Me.PrintPreviewRibbonPageGroup5, Me.PrintPreviewRibbonPageGroup6, Me.PrintPreviewRibbonPageGroup7, Me.PrintPreviewRibbonPageGroup8}
        For i = 0 To groups.Length - 1
            groups(i).Name = "PrintPreviewRibbonPageGroup" & (i + 1)
            groups(i).Kind = kinds(i)
            groups(i).Text = kinds(i).ToString()
            Me.RibbonPage2.Groups.Add(groups(i))
        Next
        Me.DocumentViewerRibbonController1.RibbonControl = Me.RibbonControl
        Me.DocumentViewerRibbonController1.RibbonStatusBar = Me.RibbonStatusBar

        Me.RibbonStatusBar.Name = "RibbonStatusBar"
        Me.RibbonStatusBar.Ribbon = Me.RibbonControl
        Me.TxtStatus.Name = "TxtStatus"
        Me.PrintPreviewStaticItem1.Name = "PrintPreviewStaticItem1"
        Me.PrintPreviewStaticItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Me.RibbonControl.Items.Add(Me.TxtStatus)
        Me.RibbonControl.Items.Add(Me.PrintPreviewStaticItem1)
        Me.RibbonStatusBar.ItemLinks.Add(Me.TxtStatus)
        Me.RibbonStatusBar.ItemLinks.Add(Me.PrintPreviewStaticItem1)
        Me.RibbonControl.EndInit()

        Me.NavBarControlInsights.Name = "NavBarControlInsights"
        Me.NavBarControlInsights.Dock = DockStyle.Left
        Me.NavBarControlInsights.Width = 220
        Me.NavBarControlInsights.AllowDrop = True
        Me.NavigationPaneInsights.Name = "NavigationPaneInsights"
        Me.NavigationPaneInsights.Dock = DockStyle.Fill
        Me.Controls.Add(Me.NavigationPaneInsights)
        Me.Controls.Add(Me.NavBarControlInsights)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Controls.Add(Me.RibbonControl)
        Me.Ribbon = Me.RibbonControl
        Me.StatusBar = Me.RibbonStatusBar
        Me.Name = "Insights"
        Me.Text = "Insights"
        Me.ClientSize = New Size(1282, 773)
    End Sub

    ' A ribbon button of this form, put in the group given (none for a sub-menu's items).
    Private Function RibbonButton(name As String, caption As String, group As DevExpress.XtraBars.Ribbon.RibbonPageGroup) As DevExpress.XtraBars.BarButtonItem
        Dim item As New DevExpress.XtraBars.BarButtonItem() With {.Name = name, .Caption = caption}
        Me.RibbonControl.Items.Add(item)
        If group IsNot Nothing Then group.ItemLinks.Add(item)
        Return item
    End Function
End Class
