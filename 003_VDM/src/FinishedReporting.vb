Imports VB = Microsoft.VisualBasic
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Forms
Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost, IFinishedReportDesignerAsyncContextHost

#Region " Component Designer "
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart2()

        CommandBarItem13.Caption = "Save As.."
        CommandBarItem13.Command = ReportCommand.SaveFileAs
        CommandBarItem13.Description = "Save the current report with a new name."
        CommandBarItem13.Enabled = False
        CommandBarItem13.Id = 13
        CommandBarItem13.Name = "CommandBarItem13"
        Dim SuperToolTip1 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem1 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem1 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip1.FixedTooltipWidth = True
        ToolTipTitleItem1.Text = "Save Report As"
        ToolTipItem1.LeftIndent = 6
        ToolTipItem1.Text = "Save the current report with a new name."
        SuperToolTip1.Items.Add(ToolTipTitleItem1)
        SuperToolTip1.Items.Add(ToolTipItem1)
        SuperToolTip1.MaxWidth = 210
        CommandBarItem13.SuperTip = SuperToolTip1
        CommandBarItem14.Caption = "Paste"
        CommandBarItem14.Command = ReportCommand.Paste
        CommandBarItem14.Enabled = False
        CommandBarItem14.Id = 14
        CommandBarItem14.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V))
        CommandBarItem14.Name = "CommandBarItem14"
        Dim SuperToolTip2 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem2 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem2 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip2.FixedTooltipWidth = True
        ToolTipTitleItem2.Text = "Paste (Ctrl+V)"
        ToolTipItem2.LeftIndent = 6
        ToolTipItem2.Text = "Paste the contents of the Clipboard."
        SuperToolTip2.Items.Add(ToolTipTitleItem2)
        SuperToolTip2.Items.Add(ToolTipItem2)
        SuperToolTip2.MaxWidth = 210
        CommandBarItem14.SuperTip = SuperToolTip2
        CommandBarItem15.Caption = "Cut"
        CommandBarItem15.Command = ReportCommand.Cut
        CommandBarItem15.Enabled = False
        CommandBarItem15.Id = 15
        CommandBarItem15.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X))
        CommandBarItem15.Name = "CommandBarItem15"
        CommandBarItem15.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        Dim SuperToolTip3 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem3 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem3 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip3.FixedTooltipWidth = True
        ToolTipTitleItem3.Text = "Cut (Ctrl+X)"
        ToolTipItem3.LeftIndent = 6
        ToolTipItem3.Text = "Cut the selected controls from the report and put them on the Clipboard."
        SuperToolTip3.Items.Add(ToolTipTitleItem3)
        SuperToolTip3.Items.Add(ToolTipItem3)
        SuperToolTip3.MaxWidth = 210
        CommandBarItem15.SuperTip = SuperToolTip3
        CommandBarItem16.Caption = "Copy"
        CommandBarItem16.Command = ReportCommand.Copy
        CommandBarItem16.Enabled = False
        CommandBarItem16.Id = 16
        CommandBarItem16.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C))
        CommandBarItem16.Name = "CommandBarItem16"
        CommandBarItem16.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        Dim SuperToolTip4 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem4 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem4 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip4.FixedTooltipWidth = True
        ToolTipTitleItem4.Text = "Copy (Ctrl+C)"
        ToolTipItem4.LeftIndent = 6
        ToolTipItem4.Text = "Copy the selected controls and put them on the Clipboard."
        SuperToolTip4.Items.Add(ToolTipTitleItem4)
        SuperToolTip4.Items.Add(ToolTipItem4)
        SuperToolTip4.MaxWidth = 210
        CommandBarItem16.SuperTip = SuperToolTip4
        BarEditItem1.Edit = RecentlyUsedItemsComboBox1
        BarEditItem1.EditWidth = 140
        BarEditItem1.Id = 17
        BarEditItem1.Name = "BarEditItem1"
        Dim SuperToolTip5 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem5 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem5 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip5.FixedTooltipWidth = True
        ToolTipTitleItem5.Text = "Font"
        ToolTipItem5.LeftIndent = 6
        ToolTipItem5.Text = "Change the font face."
        SuperToolTip5.Items.Add(ToolTipTitleItem5)
        SuperToolTip5.Items.Add(ToolTipItem5)
        SuperToolTip5.MaxWidth = 210
        BarEditItem1.SuperTip = SuperToolTip5
        RecentlyUsedItemsComboBox1.AppearanceDropDown.Font = New System.Drawing.Font("Tahoma", 11.25!)
        RecentlyUsedItemsComboBox1.AppearanceDropDown.Options.UseFont = True
        RecentlyUsedItemsComboBox1.AutoHeight = False
        RecentlyUsedItemsComboBox1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        RecentlyUsedItemsComboBox1.Name = "RecentlyUsedItemsComboBox1"
        BarEditItem2.Edit = DesignRepositoryItemComboBox1
        BarEditItem2.EditWidth = 55
        BarEditItem2.Id = 18
        BarEditItem2.Name = "BarEditItem2"
        Dim SuperToolTip6 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem6 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem6 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip6.FixedTooltipWidth = True
        ToolTipTitleItem6.Text = "Font Size"
        ToolTipItem6.LeftIndent = 6
        ToolTipItem6.Text = "Change the font size."
        SuperToolTip6.Items.Add(ToolTipTitleItem6)
        SuperToolTip6.Items.Add(ToolTipItem6)
        SuperToolTip6.MaxWidth = 210
        BarEditItem2.SuperTip = SuperToolTip6
        DesignRepositoryItemComboBox1.AutoHeight = False
        DesignRepositoryItemComboBox1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        DesignRepositoryItemComboBox1.DropDownRows = 16
        DesignRepositoryItemComboBox1.Name = "DesignRepositoryItemComboBox1"
        BarDockPanelsListItem1.Caption = "Windows"
        BarDockPanelsListItem1.DockManager = XrDesignDockManager1
        BarDockPanelsListItem1.Id = 19
        BarDockPanelsListItem1.Name = "BarDockPanelsListItem1"
        BarDockPanelsListItem1.ShowCustomizationItem = False
        BarDockPanelsListItem1.ShowDockPanels = True
        BarDockPanelsListItem1.ShowToolbars = False
        Dim SuperToolTip7 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem7 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem7 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip7.FixedTooltipWidth = True
        ToolTipTitleItem7.Text = "Show/Hide Windows"
        ToolTipItem7.LeftIndent = 6
        ToolTipItem7.Text = "Change the visibility of dock panels that assist in report creation."
        SuperToolTip7.Items.Add(ToolTipTitleItem7)
        SuperToolTip7.Items.Add(ToolTipItem7)
        SuperToolTip7.MaxWidth = 210
        BarDockPanelsListItem1.SuperTip = SuperToolTip7
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FinishedReporting))
        XrDesignDockManager1.Form = Me
        XrDesignDockManager1.ImageStream = CType(resources.GetObject("XrDesignDockManager1.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        XrDesignDockManager1.RootPanels.AddRange(New DevExpress.XtraBars.Docking.DockPanel() {panelContainer1, panelContainer4})
        XrDesignDockManager1.TopZIndexControls.AddRange(New String() {"DevExpress.XtraBars.BarDockControl", "DevExpress.XtraBars.StandaloneBarDockControl", "System.Windows.Forms.StatusBar", "System.Windows.Forms.MenuStrip", "System.Windows.Forms.StatusStrip", "DevExpress.XtraBars.Ribbon.RibbonStatusBar", "DevExpress.XtraBars.Ribbon.RibbonControl", "DevExpress.XtraBars.Navigation.OfficeNavigationBar", "DevExpress.XtraBars.Navigation.TileNavPane", "DevExpress.XtraBars.TabFormControl", "DevExpress.XtraReports.UserDesigner.XRToolBoxPanel"})
        panelContainer1.Controls.Add(panelContainer2)
        panelContainer1.Controls.Add(panelContainer3)
        panelContainer1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Right
        panelContainer1.ID = New System.Guid("cc90d982-64e2-4c50-bae2-c05df3e80dd6")
        panelContainer1.Location = New System.Drawing.Point(917, 158)
        panelContainer1.Name = "panelContainer1"
        panelContainer1.OriginalSize = New System.Drawing.Size(357, 200)
        panelContainer1.Size = New System.Drawing.Size(357, 552)
        panelContainer1.Text = "panelContainer1"
        panelContainer2.ActiveChild = FieldListDockPanel1
        panelContainer2.Controls.Add(ReportExplorerDockPanel1)
        panelContainer2.Controls.Add(FieldListDockPanel1)
        panelContainer2.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        panelContainer2.ID = New System.Guid("e0fde183-d1d8-44fb-b65e-6b9acc9d0c74")
        panelContainer2.Location = New System.Drawing.Point(0, 0)
        panelContainer2.Name = "panelContainer2"
        panelContainer2.OriginalSize = New System.Drawing.Size(357, 277)
        panelContainer2.Size = New System.Drawing.Size(357, 276)
        panelContainer2.Tabbed = True
        panelContainer2.Text = "panelContainer2"
        FieldListDockPanel1.Controls.Add(FieldListDockPanel1_Container)
        FieldListDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        FieldListDockPanel1.ID = New System.Guid("faf69838-a93f-4114-83e8-d0d09cc5ce95")
        FieldListDockPanel1.Location = New System.Drawing.Point(1, 23)
        FieldListDockPanel1.Name = "FieldListDockPanel1"
        FieldListDockPanel1.OriginalSize = New System.Drawing.Size(356, 202)
        FieldListDockPanel1.Size = New System.Drawing.Size(356, 226)
        FieldListDockPanel1.Text = "Field List"
        FieldListDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        FieldListDockPanel1_Container.Name = "FieldListDockPanel1_Container"
        FieldListDockPanel1_Container.Size = New System.Drawing.Size(356, 226)
        FieldListDockPanel1_Container.TabIndex = 0
        ReportExplorerDockPanel1.Controls.Add(ReportExplorerDockPanel1_Container)
        ReportExplorerDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        ReportExplorerDockPanel1.ID = New System.Guid("fb3ec6cc-3b9b-4b9c-91cf-cff78c1edbf1")
        ReportExplorerDockPanel1.Location = New System.Drawing.Point(1, 23)
        ReportExplorerDockPanel1.Name = "ReportExplorerDockPanel1"
        ReportExplorerDockPanel1.OriginalSize = New System.Drawing.Size(356, 202)
        ReportExplorerDockPanel1.Size = New System.Drawing.Size(356, 226)
        ReportExplorerDockPanel1.Text = "Report Explorer"
        ReportExplorerDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        ReportExplorerDockPanel1_Container.Name = "ReportExplorerDockPanel1_Container"
        ReportExplorerDockPanel1_Container.Size = New System.Drawing.Size(356, 226)
        ReportExplorerDockPanel1_Container.TabIndex = 0
        panelContainer3.ActiveChild = PropertyGridDockPanel1
        panelContainer3.Controls.Add(PropertyGridDockPanel1)
        panelContainer3.Controls.Add(ReportGalleryDockPanel1)
        panelContainer3.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        panelContainer3.ID = New System.Guid("6f20690d-9187-4033-a4b5-1381856744a9")
        panelContainer3.Location = New System.Drawing.Point(0, 276)
        panelContainer3.Name = "panelContainer3"
        panelContainer3.OriginalSize = New System.Drawing.Size(357, 277)
        panelContainer3.Size = New System.Drawing.Size(357, 276)
        panelContainer3.Tabbed = True
        panelContainer3.Text = "panelContainer3"
        PropertyGridDockPanel1.Controls.Add(PropertyGridDockPanel1_Container)
        PropertyGridDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        PropertyGridDockPanel1.ID = New System.Guid("b38d12c3-cd06-4dec-b93d-63a0088e495a")
        PropertyGridDockPanel1.Location = New System.Drawing.Point(1, 24)
        PropertyGridDockPanel1.Name = "PropertyGridDockPanel1"
        PropertyGridDockPanel1.OriginalSize = New System.Drawing.Size(356, 201)
        PropertyGridDockPanel1.Size = New System.Drawing.Size(356, 225)
        PropertyGridDockPanel1.Text = "Properties"
        PropertyGridDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        PropertyGridDockPanel1_Container.Name = "PropertyGridDockPanel1_Container"
        PropertyGridDockPanel1_Container.Size = New System.Drawing.Size(356, 225)
        PropertyGridDockPanel1_Container.TabIndex = 0
        ReportGalleryDockPanel1.Controls.Add(ReportGalleryDockPanel1_Container)
        ReportGalleryDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        ReportGalleryDockPanel1.ID = New System.Guid("7cd5b1e8-63bb-46f7-af65-af61eb851a38")
        ReportGalleryDockPanel1.Location = New System.Drawing.Point(1, 24)
        ReportGalleryDockPanel1.Name = "ReportGalleryDockPanel1"
        ReportGalleryDockPanel1.OriginalSize = New System.Drawing.Size(356, 201)
        ReportGalleryDockPanel1.Size = New System.Drawing.Size(356, 225)
        ReportGalleryDockPanel1.Text = "Report Gallery"
        ReportGalleryDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        ReportGalleryDockPanel1_Container.Name = "ReportGalleryDockPanel1_Container"
        ReportGalleryDockPanel1_Container.Size = New System.Drawing.Size(356, 225)
        ReportGalleryDockPanel1_Container.TabIndex = 0
        panelContainer4.ActiveChild = GroupAndSortDockPanel1
        panelContainer4.Controls.Add(GroupAndSortDockPanel1)
        panelContainer4.Controls.Add(ErrorListDockPanel1)
        panelContainer4.Dock = DevExpress.XtraBars.Docking.DockingStyle.Bottom
        panelContainer4.ID = New System.Guid("3b7265d6-c6d2-47ae-a50f-27d5accb2306")
        panelContainer4.Location = New System.Drawing.Point(0, 510)
        panelContainer4.Name = "panelContainer4"
        panelContainer4.OriginalSize = New System.Drawing.Size(200, 200)
        panelContainer4.Size = New System.Drawing.Size(917, 200)
        panelContainer4.Tabbed = True
        panelContainer4.Text = "panelContainer4"
        GroupAndSortDockPanel1.Controls.Add(GroupAndSortDockPanel1_Container)
        GroupAndSortDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        GroupAndSortDockPanel1.ID = New System.Guid("4bab159e-c495-4d67-87dc-f4e895da443e")
        GroupAndSortDockPanel1.Location = New System.Drawing.Point(0, 24)
        GroupAndSortDockPanel1.Name = "GroupAndSortDockPanel1"
        GroupAndSortDockPanel1.OriginalSize = New System.Drawing.Size(917, 125)
        GroupAndSortDockPanel1.Size = New System.Drawing.Size(917, 149)
        GroupAndSortDockPanel1.Text = "Group and Sort"
        GroupAndSortDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        GroupAndSortDockPanel1_Container.Name = "GroupAndSortDockPanel1_Container"
        GroupAndSortDockPanel1_Container.Size = New System.Drawing.Size(917, 149)
        GroupAndSortDockPanel1_Container.TabIndex = 0
        ErrorListDockPanel1.Controls.Add(ErrorListDockPanel1_Container)
        ErrorListDockPanel1.Dock = DevExpress.XtraBars.Docking.DockingStyle.Fill
        ErrorListDockPanel1.ID = New System.Guid("5a9a01fd-6e95-4e81-a8c4-ac63153d7488")
        ErrorListDockPanel1.Location = New System.Drawing.Point(0, 24)
        ErrorListDockPanel1.Name = "ErrorListDockPanel1"
        ErrorListDockPanel1.OriginalSize = New System.Drawing.Size(917, 125)
        ErrorListDockPanel1.Size = New System.Drawing.Size(917, 149)
        ErrorListDockPanel1.Text = "Report Design Analyzer"
        ErrorListDockPanel1_Container.Location = New System.Drawing.Point(0, 0)
        ErrorListDockPanel1_Container.Name = "ErrorListDockPanel1_Container"
        ErrorListDockPanel1_Container.Size = New System.Drawing.Size(917, 149)
        ErrorListDockPanel1_Container.TabIndex = 0
        CommandBarItem17.Caption = "Bold"
        CommandBarItem17.Command = ReportCommand.FontBold
        CommandBarItem17.Enabled = False
        CommandBarItem17.Id = 20
        CommandBarItem17.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.B))
        CommandBarItem17.Name = "CommandBarItem17"
        Dim SuperToolTip8 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem8 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem8 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip8.FixedTooltipWidth = True
        ToolTipTitleItem8.Text = "Bold (Ctrl+B)"
        ToolTipItem8.LeftIndent = 6
        ToolTipItem8.Text = "Make the selected text bold."
        SuperToolTip8.Items.Add(ToolTipTitleItem8)
        SuperToolTip8.Items.Add(ToolTipItem8)
        SuperToolTip8.MaxWidth = 210
        CommandBarItem17.SuperTip = SuperToolTip8
        CommandBarItem18.Caption = "Italic"
        CommandBarItem18.Command = ReportCommand.FontItalic
        CommandBarItem18.Enabled = False
        CommandBarItem18.Id = 21
        CommandBarItem18.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I))
        CommandBarItem18.Name = "CommandBarItem18"
        Dim SuperToolTip9 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem9 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem9 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip9.FixedTooltipWidth = True
        ToolTipTitleItem9.Text = "Italic (Ctrl+I)"
        ToolTipItem9.LeftIndent = 6
        ToolTipItem9.Text = "Italicize the text."
        SuperToolTip9.Items.Add(ToolTipTitleItem9)
        SuperToolTip9.Items.Add(ToolTipItem9)
        SuperToolTip9.MaxWidth = 210
        CommandBarItem18.SuperTip = SuperToolTip9
        CommandBarItem19.Caption = "Underline"
        CommandBarItem19.Command = ReportCommand.FontUnderline
        CommandBarItem19.Enabled = False
        CommandBarItem19.Id = 22
        CommandBarItem19.ItemShortcut = New DevExpress.XtraBars.BarShortcut((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.U))
        CommandBarItem19.Name = "CommandBarItem19"
        Dim SuperToolTip10 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem10 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem10 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip10.FixedTooltipWidth = True
        ToolTipTitleItem10.Text = "Underline (Ctrl+U)"
        ToolTipItem10.LeftIndent = 6
        ToolTipItem10.Text = "Underline the selected text."
        SuperToolTip10.Items.Add(ToolTipTitleItem10)
        SuperToolTip10.Items.Add(ToolTipItem10)
        SuperToolTip10.MaxWidth = 210
        CommandBarItem19.SuperTip = SuperToolTip10
        CommandColorBarItem1.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandColorBarItem1.Caption = "Foreground Color"
        CommandColorBarItem1.CloseSubMenuOnClickMode = DevExpress.Utils.DefaultBoolean.[False]
        CommandColorBarItem1.Command = ReportCommand.ForeColor
        CommandColorBarItem1.Enabled = False
        CommandColorBarItem1.Id = 23
        CommandColorBarItem1.Name = "CommandColorBarItem1"
        Dim SuperToolTip11 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem11 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem11 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip11.FixedTooltipWidth = True
        ToolTipTitleItem11.Text = "Foreground Color"
        ToolTipItem11.LeftIndent = 6
        ToolTipItem11.Text = "Change the text foreground color."
        SuperToolTip11.Items.Add(ToolTipTitleItem11)
        SuperToolTip11.Items.Add(ToolTipItem11)
        SuperToolTip11.MaxWidth = 210
        CommandColorBarItem1.SuperTip = SuperToolTip11
        CommandColorBarItem2.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandColorBarItem2.Caption = "Background Color"
        CommandColorBarItem2.CloseSubMenuOnClickMode = DevExpress.Utils.DefaultBoolean.[False]
        CommandColorBarItem2.Command = ReportCommand.BackColor
        CommandColorBarItem2.Enabled = False
        CommandColorBarItem2.Id = 24
        CommandColorBarItem2.Name = "CommandColorBarItem2"
        Dim SuperToolTip12 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem12 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem12 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip12.FixedTooltipWidth = True
        ToolTipTitleItem12.Text = "Background Color"
        ToolTipItem12.LeftIndent = 6
        ToolTipItem12.Text = "Change the text background color."
        SuperToolTip12.Items.Add(ToolTipTitleItem12)
        SuperToolTip12.Items.Add(ToolTipItem12)
        SuperToolTip12.MaxWidth = 210
        CommandColorBarItem2.SuperTip = SuperToolTip12
        CommandBarItem20.Caption = "Align Text Left"
        CommandBarItem20.Command = ReportCommand.JustifyLeft
        CommandBarItem20.Enabled = False
        CommandBarItem20.Id = 25
        CommandBarItem20.Name = "CommandBarItem20"
        Dim SuperToolTip13 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem13 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem13 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip13.FixedTooltipWidth = True
        ToolTipTitleItem13.Text = "Align Text Left"
        ToolTipItem13.LeftIndent = 6
        ToolTipItem13.Text = "Align text to the left."
        SuperToolTip13.Items.Add(ToolTipTitleItem13)
        SuperToolTip13.Items.Add(ToolTipItem13)
        SuperToolTip13.MaxWidth = 210
        CommandBarItem20.SuperTip = SuperToolTip13
        CommandBarItem21.Caption = "Center Text"
        CommandBarItem21.Command = ReportCommand.JustifyCenter
        CommandBarItem21.Enabled = False
        CommandBarItem21.Id = 26
        CommandBarItem21.Name = "CommandBarItem21"
        Dim SuperToolTip14 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem14 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem14 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip14.FixedTooltipWidth = True
        ToolTipTitleItem14.Text = "Center Text"
        ToolTipItem14.LeftIndent = 6
        ToolTipItem14.Text = "Center text between the left and right sides."
        SuperToolTip14.Items.Add(ToolTipTitleItem14)
        SuperToolTip14.Items.Add(ToolTipItem14)
        SuperToolTip14.MaxWidth = 210
        CommandBarItem21.SuperTip = SuperToolTip14
        CommandBarItem22.Caption = "Align Text Right"
        CommandBarItem22.Command = ReportCommand.JustifyRight
        CommandBarItem22.Enabled = False
        CommandBarItem22.Id = 27
        CommandBarItem22.Name = "CommandBarItem22"
        Dim SuperToolTip15 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem15 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem15 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip15.FixedTooltipWidth = True
        ToolTipTitleItem15.Text = "Align Text Right"
        ToolTipItem15.LeftIndent = 6
        ToolTipItem15.Text = "Align text to the right."
        SuperToolTip15.Items.Add(ToolTipTitleItem15)
        SuperToolTip15.Items.Add(ToolTipItem15)
        SuperToolTip15.MaxWidth = 210
        CommandBarItem22.SuperTip = SuperToolTip15
        CommandBarItem23.Caption = "Justify"
        CommandBarItem23.Command = ReportCommand.JustifyJustify
        CommandBarItem23.Enabled = False
        CommandBarItem23.Id = 28
        CommandBarItem23.Name = "CommandBarItem23"
        Dim SuperToolTip16 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem16 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem16 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip16.FixedTooltipWidth = True
        ToolTipTitleItem16.Text = "Justify"
        ToolTipItem16.LeftIndent = 6
        ToolTipItem16.Text = "Distribute text evenly to the left and right sides."
        SuperToolTip16.Items.Add(ToolTipTitleItem16)
        SuperToolTip16.Items.Add(ToolTipItem16)
        SuperToolTip16.MaxWidth = 210
        CommandBarItem23.SuperTip = SuperToolTip16
        CommandBarItem24.Caption = "Strikethrough"
        CommandBarItem24.Command = ReportCommand.FontStrikeout
        CommandBarItem24.Enabled = False
        CommandBarItem24.Id = 29
        CommandBarItem24.Name = "CommandBarItem24"
        Dim SuperToolTip17 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem17 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem17 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip17.FixedTooltipWidth = True
        ToolTipTitleItem17.Text = "Strikethrough"
        ToolTipItem17.LeftIndent = 6
        ToolTipItem17.Text = "Cross the selected text out by drawing a line through it."
        SuperToolTip17.Items.Add(ToolTipTitleItem17)
        SuperToolTip17.Items.Add(ToolTipItem17)
        SuperToolTip17.MaxWidth = 210
        CommandBarItem24.SuperTip = SuperToolTip17
        CommandBarItem25.Caption = "Align Text Top"
        CommandBarItem25.Command = ReportCommand.VertAlignTop
        CommandBarItem25.Enabled = False
        CommandBarItem25.Id = 30
        CommandBarItem25.Name = "CommandBarItem25"
        Dim SuperToolTip18 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem18 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem18 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip18.FixedTooltipWidth = True
        ToolTipTitleItem18.Text = "Align Text Top"
        ToolTipItem18.LeftIndent = 6
        ToolTipItem18.Text = "Align tet to the top."
        SuperToolTip18.Items.Add(ToolTipTitleItem18)
        SuperToolTip18.Items.Add(ToolTipItem18)
        SuperToolTip18.MaxWidth = 210
        CommandBarItem25.SuperTip = SuperToolTip18
        CommandBarItem26.Caption = "Align Text Middle"
        CommandBarItem26.Command = ReportCommand.VertAlignMiddle
        CommandBarItem26.Enabled = False
        CommandBarItem26.Id = 31
        CommandBarItem26.Name = "CommandBarItem26"
        Dim SuperToolTip19 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem19 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem19 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip19.FixedTooltipWidth = True
        ToolTipTitleItem19.Text = "Align Text Middle"
        ToolTipItem19.LeftIndent = 6
        ToolTipItem19.Text = "Center text between the top and bottom."
        SuperToolTip19.Items.Add(ToolTipTitleItem19)
        SuperToolTip19.Items.Add(ToolTipItem19)
        SuperToolTip19.MaxWidth = 210
        CommandBarItem26.SuperTip = SuperToolTip19
        CommandBarItem27.Caption = "Align Text Bottom"
        CommandBarItem27.Command = ReportCommand.VertAlignBottom
        CommandBarItem27.Enabled = False
        CommandBarItem27.Id = 32
        CommandBarItem27.Name = "CommandBarItem27"
        Dim SuperToolTip20 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem20 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem20 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip20.FixedTooltipWidth = True
        ToolTipTitleItem20.Text = "Align Text Bottom"
        ToolTipItem20.LeftIndent = 6
        ToolTipItem20.Text = "Align text to the bottom."
        SuperToolTip20.Items.Add(ToolTipTitleItem20)
        SuperToolTip20.Items.Add(ToolTipItem20)
        SuperToolTip20.MaxWidth = 210
        CommandBarItem27.SuperTip = SuperToolTip20
        CommandBarItem31.Caption = "Extract Style"
        CommandBarItem31.Command = ReportCommand.ExtractStyle
        CommandBarItem31.Enabled = False
        CommandBarItem31.Id = 36
        CommandBarItem31.Name = "CommandBarItem31"
        Dim SuperToolTip21 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem21 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem21 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip21.FixedTooltipWidth = True
        ToolTipTitleItem21.Text = "Extract Style"
        ToolTipItem21.LeftIndent = 6
        ToolTipItem21.Text = "Create a new style based on the selected control's appearance settings. Apply the" & "n created style from the Styles gallery to other controls in your report."
        SuperToolTip21.Items.Add(ToolTipTitleItem21)
        SuperToolTip21.Items.Add(ToolTipItem21)
        SuperToolTip21.MaxWidth = 210
        CommandBarItem31.SuperTip = SuperToolTip21
        CommandBarItem32.Caption = "All Borders"
        CommandBarItem32.Command = ReportCommand.BordersAll
        CommandBarItem32.Enabled = False
        CommandBarItem32.Id = 37
        CommandBarItem32.Name = "CommandBarItem32"
        Dim SuperToolTip22 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem22 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem22 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip22.FixedTooltipWidth = True
        ToolTipTitleItem22.Text = "All Borders"
        ToolTipItem22.LeftIndent = 6
        ToolTipItem22.Text = "Add all borders to the selected controls."
        SuperToolTip22.Items.Add(ToolTipTitleItem22)
        SuperToolTip22.Items.Add(ToolTipItem22)
        SuperToolTip22.MaxWidth = 210
        CommandBarItem32.SuperTip = SuperToolTip22
        CommandBarItem33.Caption = "No Border"
        CommandBarItem33.Command = ReportCommand.BordersNone
        CommandBarItem33.Enabled = False
        CommandBarItem33.Id = 38
        CommandBarItem33.Name = "CommandBarItem33"
        Dim SuperToolTip23 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem23 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem23 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip23.FixedTooltipWidth = True
        ToolTipTitleItem23.Text = "No Border"
        ToolTipItem23.LeftIndent = 6
        ToolTipItem23.Text = "Remove borders from the selected controls."
        SuperToolTip23.Items.Add(ToolTipTitleItem23)
        SuperToolTip23.Items.Add(ToolTipItem23)
        SuperToolTip23.MaxWidth = 210
        CommandBarItem33.SuperTip = SuperToolTip23
        CommandBarItem34.Caption = "Left Border"
        CommandBarItem34.Command = ReportCommand.BordersLeft
        CommandBarItem34.Enabled = False
        CommandBarItem34.Id = 39
        CommandBarItem34.Name = "CommandBarItem34"
        Dim SuperToolTip24 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem24 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem24 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip24.FixedTooltipWidth = True
        ToolTipTitleItem24.Text = "Left Border"
        ToolTipItem24.LeftIndent = 6
        ToolTipItem24.Text = "Add the left border to the selected controls."
        SuperToolTip24.Items.Add(ToolTipTitleItem24)
        SuperToolTip24.Items.Add(ToolTipItem24)
        SuperToolTip24.MaxWidth = 210
        CommandBarItem34.SuperTip = SuperToolTip24
        CommandBarItem35.Caption = "Top Border"
        CommandBarItem35.Command = ReportCommand.BordersTop
        CommandBarItem35.Enabled = False
        CommandBarItem35.Id = 40
        CommandBarItem35.Name = "CommandBarItem35"
        Dim SuperToolTip25 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem25 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem25 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip25.FixedTooltipWidth = True
        ToolTipTitleItem25.Text = "Top Border"
        ToolTipItem25.LeftIndent = 6
        ToolTipItem25.Text = "Add the top border to the selected controls."
        SuperToolTip25.Items.Add(ToolTipTitleItem25)
        SuperToolTip25.Items.Add(ToolTipItem25)
        SuperToolTip25.MaxWidth = 210
        CommandBarItem35.SuperTip = SuperToolTip25
        CommandBarItem36.Caption = "Right Border"
        CommandBarItem36.Command = ReportCommand.BordersRight
        CommandBarItem36.Enabled = False
        CommandBarItem36.Id = 41
        CommandBarItem36.Name = "CommandBarItem36"
        Dim SuperToolTip26 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem26 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem26 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip26.FixedTooltipWidth = True
        ToolTipTitleItem26.Text = "Right Border"
        ToolTipItem26.LeftIndent = 6
        ToolTipItem26.Text = "Add the right border to the selected controls."
        SuperToolTip26.Items.Add(ToolTipTitleItem26)
        SuperToolTip26.Items.Add(ToolTipItem26)
        SuperToolTip26.MaxWidth = 210
        CommandBarItem36.SuperTip = SuperToolTip26
        CommandBarItem37.Caption = "Bottom Border"
        CommandBarItem37.Command = ReportCommand.BordersBottom
        CommandBarItem37.Enabled = False
        CommandBarItem37.Id = 42
        CommandBarItem37.Name = "CommandBarItem37"
        Dim SuperToolTip27 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem27 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem27 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip27.FixedTooltipWidth = True
        ToolTipTitleItem27.Text = "Bottom Border"
        ToolTipItem27.LeftIndent = 6
        ToolTipItem27.Text = "Add the bottom border to the selected controls."
        SuperToolTip27.Items.Add(ToolTipTitleItem27)
        SuperToolTip27.Items.Add(ToolTipItem27)
        SuperToolTip27.MaxWidth = 210
        CommandBarItem37.SuperTip = SuperToolTip27
        CommandColorBarItem3.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandColorBarItem3.Caption = "Border Color"
        CommandColorBarItem3.CloseSubMenuOnClickMode = DevExpress.Utils.DefaultBoolean.[False]
        CommandColorBarItem3.Command = ReportCommand.BorderColor
        CommandColorBarItem3.Enabled = False
        CommandColorBarItem3.Id = 43
        CommandColorBarItem3.Name = "CommandColorBarItem3"
        Dim SuperToolTip28 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem28 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem28 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip28.FixedTooltipWidth = True
        ToolTipTitleItem28.Text = "Border Color"
        ToolTipItem28.LeftIndent = 6
        ToolTipItem28.Text = "Change the border color."
        SuperToolTip28.Items.Add(ToolTipTitleItem28)
        SuperToolTip28.Items.Add(ToolTipItem28)
        SuperToolTip28.MaxWidth = 210
        CommandColorBarItem3.SuperTip = SuperToolTip28
        CommandBarItem38.ActAsDropDown = True
        CommandBarItem38.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandBarItem38.Caption = "Border Width"
        CommandBarItem38.Command = ReportCommand.BorderWidth
        CommandBarItem38.Enabled = False
        CommandBarItem38.Id = 44
        CommandBarItem38.Name = "CommandBarItem38"
        Dim SuperToolTip29 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem29 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem29 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip29.FixedTooltipWidth = True
        ToolTipTitleItem29.Text = "Border Width"
        ToolTipItem29.LeftIndent = 6
        ToolTipItem29.Text = "Change the border width."
        SuperToolTip29.Items.Add(ToolTipTitleItem29)
        SuperToolTip29.Items.Add(ToolTipItem29)
        SuperToolTip29.MaxWidth = 210
        CommandBarItem38.SuperTip = SuperToolTip29
        CommandBarItem39.Caption = "Align to Grid"
        CommandBarItem39.Command = ReportCommand.AlignToGrid
        CommandBarItem39.Enabled = False
        CommandBarItem39.Id = 45
        CommandBarItem39.Name = "CommandBarItem39"
        Dim SuperToolTip30 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem30 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem30 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip30.FixedTooltipWidth = True
        ToolTipTitleItem30.Text = "Align to Grid"
        ToolTipItem30.LeftIndent = 6
        ToolTipItem30.Text = "Align the positions of the selected controls to the grid."
        SuperToolTip30.Items.Add(ToolTipTitleItem30)
        SuperToolTip30.Items.Add(ToolTipItem30)
        SuperToolTip30.MaxWidth = 210
        CommandBarItem39.SuperTip = SuperToolTip30
        CommandBarItem40.Caption = "Align Lefts"
        CommandBarItem40.Command = ReportCommand.AlignLeft
        CommandBarItem40.Enabled = False
        CommandBarItem40.Id = 46
        CommandBarItem40.Name = "CommandBarItem40"
        Dim SuperToolTip31 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem31 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem31 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip31.FixedTooltipWidth = True
        ToolTipTitleItem31.Text = "Align Lefts"
        ToolTipItem31.LeftIndent = 6
        ToolTipItem31.Text = "Left align the selected controls."
        SuperToolTip31.Items.Add(ToolTipTitleItem31)
        SuperToolTip31.Items.Add(ToolTipItem31)
        SuperToolTip31.MaxWidth = 210
        CommandBarItem40.SuperTip = SuperToolTip31
        CommandBarItem41.Caption = "Align Centers"
        CommandBarItem41.Command = ReportCommand.AlignVerticalCenters
        CommandBarItem41.Enabled = False
        CommandBarItem41.Id = 47
        CommandBarItem41.Name = "CommandBarItem41"
        Dim SuperToolTip32 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem32 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem32 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip32.FixedTooltipWidth = True
        ToolTipTitleItem32.Text = "Align Centers"
        ToolTipItem32.LeftIndent = 6
        ToolTipItem32.Text = "Align the centers of the selected controls vertically."
        SuperToolTip32.Items.Add(ToolTipTitleItem32)
        SuperToolTip32.Items.Add(ToolTipItem32)
        SuperToolTip32.MaxWidth = 210
        CommandBarItem41.SuperTip = SuperToolTip32
        CommandBarItem42.Caption = "Align Rights"
        CommandBarItem42.Command = ReportCommand.AlignRight
        CommandBarItem42.Enabled = False
        CommandBarItem42.Id = 48
        CommandBarItem42.Name = "CommandBarItem42"
        Dim SuperToolTip33 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem33 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem33 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip33.FixedTooltipWidth = True
        ToolTipTitleItem33.Text = "Align Rights"
        ToolTipItem33.LeftIndent = 6
        ToolTipItem33.Text = "Right align the selected controls."
        SuperToolTip33.Items.Add(ToolTipTitleItem33)
        SuperToolTip33.Items.Add(ToolTipItem33)
        SuperToolTip33.MaxWidth = 210
        CommandBarItem42.SuperTip = SuperToolTip33
        CommandBarItem43.Caption = "Align Tops"
        CommandBarItem43.Command = ReportCommand.AlignTop
        CommandBarItem43.Enabled = False
        CommandBarItem43.Id = 49
        CommandBarItem43.Name = "CommandBarItem43"
    End Sub
#End Region
End Class
