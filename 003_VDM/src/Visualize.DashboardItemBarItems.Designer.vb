Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars.Ribbon.Gallery
Imports DevExpress.Skins

Partial Class Visualize
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponentPart3()
		Dim GalleryItemGroup1 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
		Dim GalleryItem1 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Visualize))
		Dim GalleryItem2 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem3 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem4 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem5 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem6 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem7 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem8 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem9 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem10 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem11 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem12 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem13 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem14 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem15 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem16 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem17 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem18 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem19 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem20 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem21 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem22 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem23 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem24 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItem25 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim GalleryItemGroup2 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
		Dim GalleryItemGroup3 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
		Dim GalleryItemGroup4 As DevExpress.XtraBars.Ribbon.GalleryItemGroup = New DevExpress.XtraBars.Ribbon.GalleryItemGroup()
		Dim GalleryItem26 As DevExpress.XtraBars.Ribbon.GalleryItem = New DevExpress.XtraBars.Ribbon.GalleryItem()
		Dim SkinPaddingEdges1 As SkinPaddingEdges = New SkinPaddingEdges()
		Me.InsertGeoPointMapBarSubItem1.Name = "InsertGeoPointMapBarSubItem1"
		Me.InsertGeoPointMapBarSubItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.InsertGeoPointMapBarItem1.Id = 40
		Me.InsertGeoPointMapBarItem1.Name = "InsertGeoPointMapBarItem1"
		Me.InsertBubbleMapBarItem1.Id = 41
		Me.InsertBubbleMapBarItem1.Name = "InsertBubbleMapBarItem1"
		Me.InsertPieMapBarItem1.Id = 42
		Me.InsertPieMapBarItem1.Name = "InsertPieMapBarItem1"
		Me.InsertRangeFilterBarItem1.Id = 43
		Me.InsertRangeFilterBarItem1.Name = "InsertRangeFilterBarItem1"
		Me.InsertImagesBarSubItem1.Id = 48
		Me.InsertImagesBarSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.InsertImageBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.InsertBoundImageBarItem1)})
		Me.InsertImagesBarSubItem1.Name = "InsertImagesBarSubItem1"
		Me.InsertImagesBarSubItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.InsertImageBarItem1.Id = 49
		Me.InsertImageBarItem1.Name = "InsertImageBarItem1"
		Me.InsertBoundImageBarItem1.Id = 50
		Me.InsertBoundImageBarItem1.Name = "InsertBoundImageBarItem1"
		Me.InsertTextBoxBarItem1.Id = 51
		Me.InsertTextBoxBarItem1.Name = "InsertTextBoxBarItem1"
		Me.InsertGroupBarItem1.Id = 52
		Me.InsertGroupBarItem1.Name = "InsertGroupBarItem1"
		Me.DuplicateItemBarItem1.Id = 53
		Me.DuplicateItemBarItem1.Name = "DuplicateItemBarItem1"
		Me.DeleteItemBarItem1.Id = 54
		Me.DeleteItemBarItem1.Name = "DeleteItemBarItem1"
		Me.RemoveDataItemsBarItem1.Id = 75
		Me.RemoveDataItemsBarItem1.Name = "RemoveDataItemsBarItem1"
		Me.TransposeItemBarItem1.Id = 76
		Me.TransposeItemBarItem1.Name = "TransposeItemBarItem1"
		Me.EditRulesBarItem1.Id = 77
		Me.EditRulesBarItem1.Name = "EditRulesBarItem1"
		Me.DeleteGroupBarItem1.Id = 78
		Me.DeleteGroupBarItem1.Name = "DeleteGroupBarItem1"
		Me.DashboardTitleBarItem1.Id = 79
		Me.DashboardTitleBarItem1.Name = "DashboardTitleBarItem1"
		Me.SetCurrencyCultureBarItem1.Id = 80
		Me.SetCurrencyCultureBarItem1.Name = "SetCurrencyCultureBarItem1"
		Me.DashboardColorSchemeBarItem1.Id = 81
		Me.DashboardColorSchemeBarItem1.Name = "DashboardColorSchemeBarItem1"
		Me.DashboardAutomaticUpdatesBarItem1.Id = 83
		Me.DashboardAutomaticUpdatesBarItem1.Name = "DashboardAutomaticUpdatesBarItem1"
		Me.UpdateDataBarItem1.Id = 84
		Me.UpdateDataBarItem1.Name = "UpdateDataBarItem1"
		Me.DashboardSkinsBarItem1.Gallery.AllowHoverImages = True
		Me.DashboardSkinsBarItem1.Gallery.ColumnCount = 4
		Me.DashboardSkinsBarItem1.Gallery.FixedHoverImageSize = False
		GalleryItemGroup1.Caption = "Standard Skins"
		GalleryItem1.Caption = "Basic"
		GalleryItem1.Hint = "Basic"
		GalleryItem1.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage"), SvgImage)
		GalleryItem1.Tag = "Basic"
		GalleryItem1.Value = "Basic"
		GalleryItem2.Caption = "The Bezier"
		GalleryItem2.Hint = "The Bezier"
		GalleryItem2.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage1"), SvgImage)
		GalleryItem2.Tag = "The Bezier"
		GalleryItem2.Value = "The Bezier"
		GalleryItem3.Caption = "WXI"
		GalleryItem3.Hint = "WXI"
		GalleryItem3.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage2"), SvgImage)
		GalleryItem3.Tag = "WXI"
		GalleryItem3.Value = "WXI"
		GalleryItem4.Caption = "WXI Compact"
		GalleryItem4.Hint = "WXI Compact"
		GalleryItem4.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage3"), SvgImage)
		GalleryItem4.Tag = "WXI"
		GalleryItem4.Value = "WXI Compact"
		GalleryItem5.Caption = "Office 2019 Colorful"
		GalleryItem5.Hint = "Office 2019 Colorful"
		GalleryItem5.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage4"), SvgImage)
		GalleryItem5.Tag = "Office 2019 Colorful"
		GalleryItem5.Value = "Office 2019 Colorful"
		GalleryItem6.Caption = "Office 2019 Black"
		GalleryItem6.Hint = "Office 2019 Black"
		GalleryItem6.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage5"), SvgImage)
		GalleryItem6.Tag = "Office 2019 Black"
		GalleryItem6.Value = "Office 2019 Black"
		GalleryItem7.Caption = "Office 2019 White"
		GalleryItem7.Checked = True
		GalleryItem7.Hint = "Office 2019 White"
		GalleryItem7.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage6"), SvgImage)
		GalleryItem7.Tag = "Office 2019 White"
		GalleryItem7.Value = "Office 2019 White"
		GalleryItem8.Caption = "Office 2019 Dark"
		GalleryItem8.Hint = "Office 2019 Dark"
		GalleryItem8.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage7"), SvgImage)
		GalleryItem8.Tag = "Office 2019 Dark Gray"
		GalleryItem8.Value = "Office 2019 Dark"
		GalleryItem9.Caption = "High Contrast"
		GalleryItem9.Hint = "High Contrast"
		GalleryItem9.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage8"), SvgImage)
		GalleryItem9.Tag = "High Contrast"
		GalleryItem9.Value = "High Contrast"
		GalleryItem10.Caption = "DevExpress Style"
		GalleryItem10.Hint = "DevExpress Style"
		GalleryItem10.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage9"), SvgImage)
		GalleryItem10.Tag = "DevExpress Style"
		GalleryItem10.Value = "DevExpress Style"
		GalleryItem11.Caption = "DevExpress Dark Style"
		GalleryItem11.Hint = "DevExpress Dark Style"
		GalleryItem11.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage10"), SvgImage)
		GalleryItem11.Tag = "DevExpress Dark Style"
		GalleryItem11.Value = "DevExpress Dark Style"
		GalleryItem12.Caption = "Office 2016 Colorful"
		GalleryItem12.Hint = "Office 2016 Colorful"
		GalleryItem12.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage11"), SvgImage)
		GalleryItem12.Tag = "Office 2016 Colorful"
		GalleryItem12.Value = "Office 2016 Colorful"
		GalleryItem13.Caption = "Office 2016 Dark"
		GalleryItem13.Hint = "Office 2016 Dark"
		GalleryItem13.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage12"), SvgImage)
		GalleryItem13.Tag = "Office 2016 Dark"
		GalleryItem13.Value = "Office 2016 Dark"
		GalleryItem14.Caption = "Office 2016 Black"
		GalleryItem14.Hint = "Office 2016 Black"
		GalleryItem14.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage13"), SvgImage)
		GalleryItem14.Tag = "Office 2016 Black"
		GalleryItem14.Value = "Office 2016 Black"
		GalleryItem15.Caption = "Office 2013 White"
		GalleryItem15.Hint = "Office 2013 White"
		GalleryItem15.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage14"), SvgImage)
		GalleryItem15.Tag = "Office 2013"
		GalleryItem15.Value = "Office 2013 White"
		GalleryItem16.Caption = "Office 2013 Dark Gray"
		GalleryItem16.Hint = "Office 2013 Dark Gray"
		GalleryItem16.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage15"), SvgImage)
		GalleryItem16.Tag = "Office 2013 Dark Gray"
		GalleryItem16.Value = "Office 2013 Dark Gray"
		GalleryItem17.Caption = "Office 2013 Light Gray"
		GalleryItem17.Hint = "Office 2013 Light Gray"
		GalleryItem17.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage16"), SvgImage)
		GalleryItem17.Tag = "Office 2013 Light Gray"
		GalleryItem17.Value = "Office 2013 Light Gray"
		GalleryItem18.Caption = "Office 2010 Blue"
		GalleryItem18.Hint = "Office 2010 Blue"
		GalleryItem18.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage17"), SvgImage)
		GalleryItem18.Tag = "Office 2010 Blue"
		GalleryItem18.Value = "Office 2010 Blue"
		GalleryItem19.Caption = "Office 2010 Black"
		GalleryItem19.Hint = "Office 2010 Black"
		GalleryItem19.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage18"), SvgImage)
		GalleryItem19.Tag = "Office 2010 Black"
		GalleryItem19.Value = "Office 2010 Black"
		GalleryItem20.Caption = "Office 2010 Silver"
		GalleryItem20.Hint = "Office 2010 Silver"
		GalleryItem20.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage19"), SvgImage)
		GalleryItem20.Tag = "Office 2010 Silver"
		GalleryItem20.Value = "Office 2010 Silver"
		GalleryItem21.Caption = "Visual Studio 2013 Blue"
		GalleryItem21.Hint = "Visual Studio 2013 Blue"
		GalleryItem21.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage20"), SvgImage)
		GalleryItem21.Tag = "Visual Studio 2013 Blue"
		GalleryItem21.Value = "Visual Studio 2013 Blue"
		GalleryItem22.Caption = "Visual Studio 2013 Dark"
		GalleryItem22.Hint = "Visual Studio 2013 Dark"
		GalleryItem22.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage21"), SvgImage)
		GalleryItem22.Tag = "Visual Studio 2013 Dark"
		GalleryItem22.Value = "Visual Studio 2013 Dark"
		GalleryItem23.Caption = "Visual Studio 2013 Light"
		GalleryItem23.Hint = "Visual Studio 2013 Light"
		GalleryItem23.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage22"), SvgImage)
		GalleryItem23.Tag = "Visual Studio 2013 Light"
		GalleryItem23.Value = "Visual Studio 2013 Light"
		GalleryItem24.Caption = "Seven Classic"
		GalleryItem24.Hint = "Seven Classic"
		GalleryItem24.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage23"), SvgImage)
		GalleryItem24.Tag = "Seven Classic"
		GalleryItem24.Value = "Seven Classic"
		GalleryItem25.Caption = "Visual Studio 2010"
		GalleryItem25.Hint = "Visual Studio 2010"
		GalleryItem25.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage24"), SvgImage)
		GalleryItem25.Tag = "VS2010"
		GalleryItem25.Value = "Visual Studio 2010"
		GalleryItemGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem1, GalleryItem2, GalleryItem3, GalleryItem4, GalleryItem5, GalleryItem6, GalleryItem7, GalleryItem8, GalleryItem9, GalleryItem10, GalleryItem11, GalleryItem12, GalleryItem13, GalleryItem14, GalleryItem15, GalleryItem16, GalleryItem17, GalleryItem18, GalleryItem19, GalleryItem20, GalleryItem21, GalleryItem22, GalleryItem23, GalleryItem24, GalleryItem25})
		GalleryItemGroup2.Caption = "Bonus Skins"
		GalleryItemGroup2.Visible = False
		GalleryItemGroup3.Caption = "Theme Skins"
		GalleryItemGroup3.Visible = False
		GalleryItemGroup4.Caption = "Custom Skins"
		GalleryItem26.Caption = "DevExpress Design"
		GalleryItem26.Hint = "DevExpress Design"
		GalleryItem26.ImageOptions.SvgImage = CType(resources.GetObject("resource.SvgImage25"), SvgImage)
		GalleryItem26.Tag = "DevExpress Design"
		GalleryItem26.Value = "DevExpress Design"
		GalleryItemGroup4.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {GalleryItem26})
		Me.DashboardSkinsBarItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {GalleryItemGroup1, GalleryItemGroup2, GalleryItemGroup3, GalleryItemGroup4})
		Me.DashboardSkinsBarItem1.Gallery.ImageSize = New System.Drawing.Size(16, 16)
		Me.DashboardSkinsBarItem1.Gallery.ItemCheckMode = ItemCheckMode.SingleRadio
		Me.DashboardSkinsBarItem1.Gallery.ItemImageLayout = DevExpress.Utils.Drawing.ImageLayoutMode.[Default]
		Me.DashboardSkinsBarItem1.Gallery.ItemImageLocation = DevExpress.Utils.Locations.Left
		SkinPaddingEdges1.Left = 8
		SkinPaddingEdges1.Right = 8
		Me.DashboardSkinsBarItem1.Gallery.ItemImagePadding = SkinPaddingEdges1
		Me.DashboardSkinsBarItem1.Gallery.ScaleImages = DevExpress.Utils.DefaultBoolean.[False]
		Me.DashboardSkinsBarItem1.Id = 85
		Me.DashboardSkinsBarItem1.ImageOptions.Image = CType(resources.GetObject("DashboardSkinsBarItem1.ImageOptions.Image"), System.Drawing.Image)
		Me.DashboardSkinsBarItem1.ImageOptions.LargeImage = CType(resources.GetObject("DashboardSkinsBarItem1.ImageOptions.LargeImage"), System.Drawing.Image)
		Me.DashboardSkinsBarItem1.ImageOptions.SvgImage = CType(resources.GetObject("DashboardSkinsBarItem1.ImageOptions.SvgImage"), SvgImage)
		Me.DashboardSkinsBarItem1.Name = "DashboardSkinsBarItem1"
		Me.DashboardSkinsBarItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
		Me.EditFilterBarItem1.Id = 86
		Me.EditFilterBarItem1.Name = "EditFilterBarItem1"
		Me.ClearFilterBarItem1.Id = 87
		Me.ClearFilterBarItem1.Name = "ClearFilterBarItem1"
		Me.MasterFilterBarItem1.Id = 88
		Me.MasterFilterBarItem1.Name = "MasterFilterBarItem1"
		Me.MultipleValuesMasterFilterBarItem1.Id = 89
		Me.MultipleValuesMasterFilterBarItem1.Name = "MultipleValuesMasterFilterBarItem1"
		Me.DrillDownBarItem1.Id = 90
		Me.DrillDownBarItem1.Name = "DrillDownBarItem1"
		Me.GroupMasterFilterBarItem1.Id = 91
		Me.GroupMasterFilterBarItem1.Name = "GroupMasterFilterBarItem1"
		Me.GroupIgnoreMasterFilterBarItem1.Id = 92
		Me.GroupIgnoreMasterFilterBarItem1.Name = "GroupIgnoreMasterFilterBarItem1"
		Me.IgnoreMasterFiltersBarItem1.Id = 93
		Me.IgnoreMasterFiltersBarItem1.Name = "IgnoreMasterFiltersBarItem1"
		Me.CrossDataSourceFilteringBarItem1.Id = 94
		Me.CrossDataSourceFilteringBarItem1.Name = "CrossDataSourceFilteringBarItem1"
		Me.ChartTargetDimensionsArgumentsBarItem1.Id = 95
		Me.ChartTargetDimensionsArgumentsBarItem1.Name = "ChartTargetDimensionsArgumentsBarItem1"
		Me.ChartTargetDimensionsSeriesBarItem1.Id = 96
		Me.ChartTargetDimensionsSeriesBarItem1.Name = "ChartTargetDimensionsSeriesBarItem1"
		Me.ChartTargetDimensionsPointsBarItem1.Id = 97
		Me.ChartTargetDimensionsPointsBarItem1.Name = "ChartTargetDimensionsPointsBarItem1"
		Me.PieTargetDimensionsArgumentsBarItem1.Id = 98
		Me.PieTargetDimensionsArgumentsBarItem1.Name = "PieTargetDimensionsArgumentsBarItem1"
		Me.PieTargetDimensionsSeriesBarItem1.Id = 99
		Me.PieTargetDimensionsSeriesBarItem1.Name = "PieTargetDimensionsSeriesBarItem1"
		Me.PieTargetDimensionsPointsBarItem1.Id = 100
		Me.PieTargetDimensionsPointsBarItem1.Name = "PieTargetDimensionsPointsBarItem1"
		Me.GeoPointMapClusterizationBarItem1.Id = 101
		Me.GeoPointMapClusterizationBarItem1.Name = "GeoPointMapClusterizationBarItem1"
		Me.ContentAutoArrangeBarItem1.Id = 104
		Me.ContentAutoArrangeBarItem1.Name = "ContentAutoArrangeBarItem1"
		Me.ContentArrangeInColumnsBarItem1.Id = 105
		Me.ContentArrangeInColumnsBarItem1.Name = "ContentArrangeInColumnsBarItem1"
		Me.ContentArrangeInRowsBarItem1.Id = 106
		Me.ContentArrangeInRowsBarItem1.Name = "ContentArrangeInRowsBarItem1"
		Me.ContentArrangementCountBarItem1.Edit = Me.RepositoryItemSpinEdit1
		Me.ContentArrangementCountBarItem1.Id = 107
		Me.ContentArrangementCountBarItem1.Name = "ContentArrangementCountBarItem1"
		Me.RepositoryItemSpinEdit1.AutoHeight = False
		Me.RepositoryItemSpinEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
		Me.RepositoryItemSpinEdit1.IsFloatValue = False
		Me.RepositoryItemSpinEdit1.Mask.EditMask = "N00"
		Me.RepositoryItemSpinEdit1.MaxValue = New Decimal(New Integer() {10000, 0, 0, 0})
		Me.RepositoryItemSpinEdit1.MinValue = New Decimal(New Integer() {1, 0, 0, 0})
		Me.RepositoryItemSpinEdit1.Name = "RepositoryItemSpinEdit1"
		Me.GridHorizontalLinesBarItem1.Id = 108
		Me.GridHorizontalLinesBarItem1.Name = "GridHorizontalLinesBarItem1"
		Me.GridVerticalLinesBarItem1.Id = 109
		Me.GridVerticalLinesBarItem1.Name = "GridVerticalLinesBarItem1"
		Me.GridBandedRowsBarItem1.Id = 110
		Me.GridBandedRowsBarItem1.Name = "GridBandedRowsBarItem1"
		Me.GridMergeCellsBarItem1.Id = 111
		Me.GridMergeCellsBarItem1.Name = "GridMergeCellsBarItem1"
		Me.GridColumnHeadersBarItem1.Id = 112
		Me.GridColumnHeadersBarItem1.Name = "GridColumnHeadersBarItem1"
		Me.GridWordWrapBarItem1.Id = 113
		Me.GridWordWrapBarItem1.Name = "GridWordWrapBarItem1"
		Me.GridAutoFitToContentsColumnWidthModeBarItem1.Id = 114
		Me.GridAutoFitToContentsColumnWidthModeBarItem1.Name = "GridAutoFitToContentsColumnWidthModeBarItem1"
		Me.GridAutoFitToGridColumnWidthModeBarItem1.Id = 115
		Me.GridAutoFitToGridColumnWidthModeBarItem1.Name = "GridAutoFitToGridColumnWidthModeBarItem1"
		Me.ManualGridColumnWidthModeBarItem1.Id = 116
		Me.ManualGridColumnWidthModeBarItem1.Name = "ManualGridColumnWidthModeBarItem1"
		Me.ChartRotateBarItem1.Id = 117
		Me.ChartRotateBarItem1.Name = "ChartRotateBarItem1"
		Me.ChartXAxisSettingsBarItem1.Id = 118
		Me.ChartXAxisSettingsBarItem1.Name = "ChartXAxisSettingsBarItem1"
		Me.ChartYAxisSettingsBarItem1.Id = 119
		Me.ChartYAxisSettingsBarItem1.Name = "ChartYAxisSettingsBarItem1"
		Me.ScatterChartRotateBarItem1.Id = 120
		Me.ScatterChartRotateBarItem1.Name = "ScatterChartRotateBarItem1"
		Me.ScatterChartXAxisSettingsBarItem1.Id = 121
		Me.ScatterChartXAxisSettingsBarItem1.Name = "ScatterChartXAxisSettingsBarItem1"
		Me.ScatterChartYAxisSettingsBarItem1.Id = 122
		Me.ScatterChartYAxisSettingsBarItem1.Name = "ScatterChartYAxisSettingsBarItem1"
		Me.ScatterChartPointLabelOptionsBarItem1.Id = 123
		Me.ScatterChartPointLabelOptionsBarItem1.Name = "ScatterChartPointLabelOptionsBarItem1"
		Me.ChartShowLegendBarItem1.Id = 124
		Me.ChartShowLegendBarItem1.Name = "ChartShowLegendBarItem1"
		Me.ScatterChartShowLegendBarItem1.Id = 126
		Me.ScatterChartShowLegendBarItem1.Name = "ScatterChartShowLegendBarItem1"
		Me.PieLabelsDataLabelsBarItem1.Id = 129
		Me.PieLabelsDataLabelsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsArgumentAndValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsValueAndPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsArgumentAndPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsDataLabelsArgumentValueAndPercentBarItem1)})
		Me.PieLabelsDataLabelsBarItem1.Name = "PieLabelsDataLabelsBarItem1"
		Me.PieLabelsDataLabelsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.PieLabelsDataLabelsNoneBarItem1.Id = 130
		Me.PieLabelsDataLabelsNoneBarItem1.Name = "PieLabelsDataLabelsNoneBarItem1"
		Me.PieLabelsDataLabelArgumentBarItem1.Id = 131
		Me.PieLabelsDataLabelArgumentBarItem1.Name = "PieLabelsDataLabelArgumentBarItem1"
		Me.PieLabelsDataLabelsValueBarItem1.Id = 132
		Me.PieLabelsDataLabelsValueBarItem1.Name = "PieLabelsDataLabelsValueBarItem1"
		Me.PieLabelsDataLabelsArgumentAndValueBarItem1.Id = 133
		Me.PieLabelsDataLabelsArgumentAndValueBarItem1.Name = "PieLabelsDataLabelsArgumentAndValueBarItem1"
		Me.PieLabelsDataLabelsPercentBarItem1.Id = 134
		Me.PieLabelsDataLabelsPercentBarItem1.Name = "PieLabelsDataLabelsPercentBarItem1"
		Me.PieLabelsDataLabelsValueAndPercentBarItem1.Id = 135
		Me.PieLabelsDataLabelsValueAndPercentBarItem1.Name = "PieLabelsDataLabelsValueAndPercentBarItem1"
		Me.PieLabelsDataLabelsArgumentAndPercentBarItem1.Id = 136
		Me.PieLabelsDataLabelsArgumentAndPercentBarItem1.Name = "PieLabelsDataLabelsArgumentAndPercentBarItem1"
		Me.PieLabelsDataLabelsArgumentValueAndPercentBarItem1.Id = 137
		Me.PieLabelsDataLabelsArgumentValueAndPercentBarItem1.Name = "PieLabelsDataLabelsArgumentValueAndPercentBarItem1"
		Me.PieTooltipsBarItem1.Id = 138
		Me.PieTooltipsBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsArgumentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsArgumentAndValueBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsValueAndPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsArgumentAndPercentBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PieLabelsTooltipsArgumentValueAndPercentBarItem1)})
		Me.PieTooltipsBarItem1.Name = "PieTooltipsBarItem1"
		Me.PieTooltipsBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.PieLabelsTooltipsNoneBarItem1.Id = 139
		Me.PieLabelsTooltipsNoneBarItem1.Name = "PieLabelsTooltipsNoneBarItem1"
		Me.PieLabelsTooltipsArgumentBarItem1.Id = 140
		Me.PieLabelsTooltipsArgumentBarItem1.Name = "PieLabelsTooltipsArgumentBarItem1"
		Me.PieLabelsTooltipsValueBarItem1.Id = 141
		Me.PieLabelsTooltipsValueBarItem1.Name = "PieLabelsTooltipsValueBarItem1"
		Me.PieLabelsTooltipsArgumentAndValueBarItem1.Id = 142
		Me.PieLabelsTooltipsArgumentAndValueBarItem1.Name = "PieLabelsTooltipsArgumentAndValueBarItem1"
		Me.PieLabelsTooltipsPercentBarItem1.Id = 143
		Me.PieLabelsTooltipsPercentBarItem1.Name = "PieLabelsTooltipsPercentBarItem1"
		Me.PieLabelsTooltipsValueAndPercentBarItem1.Id = 144
		Me.PieLabelsTooltipsValueAndPercentBarItem1.Name = "PieLabelsTooltipsValueAndPercentBarItem1"
		Me.PieLabelsTooltipsArgumentAndPercentBarItem1.Id = 145
		Me.PieLabelsTooltipsArgumentAndPercentBarItem1.Name = "PieLabelsTooltipsArgumentAndPercentBarItem1"
		Me.PieLabelsTooltipsArgumentValueAndPercentBarItem1.Id = 146
		Me.PieLabelsTooltipsArgumentValueAndPercentBarItem1.Name = "PieLabelsTooltipsArgumentValueAndPercentBarItem1"
		Me.PieStylePieBarItem1.Id = 147
		Me.PieStylePieBarItem1.Name = "PieStylePieBarItem1"
		Me.PieStyleDonutBarItem1.Id = 148
		Me.PieStyleDonutBarItem1.Name = "PieStyleDonutBarItem1"
		Me.PieShowCaptionsBarItem1.Id = 149
		Me.PieShowCaptionsBarItem1.Name = "PieShowCaptionsBarItem1"
		Me.GaugeStyleFullCircularBarItem1.Id = 150
		Me.GaugeStyleFullCircularBarItem1.Name = "GaugeStyleFullCircularBarItem1"
		Me.GaugeStyleHalfCircularBarItem1.Id = 151
		Me.GaugeStyleHalfCircularBarItem1.Name = "GaugeStyleHalfCircularBarItem1"
		Me.GaugeStyleLeftQuarterCircularBarItem1.Id = 152
		Me.GaugeStyleLeftQuarterCircularBarItem1.Name = "GaugeStyleLeftQuarterCircularBarItem1"
		Me.GaugeStyleRightQuarterCircularBarItem1.Id = 153
		Me.GaugeStyleRightQuarterCircularBarItem1.Name = "GaugeStyleRightQuarterCircularBarItem1"
		Me.GaugeStyleThreeForthCircularBarItem1.Id = 154
		Me.GaugeStyleThreeForthCircularBarItem1.Name = "GaugeStyleThreeForthCircularBarItem1"
		Me.GaugeStyleLinearHorizontalBarItem1.Id = 155
		Me.GaugeStyleLinearHorizontalBarItem1.Name = "GaugeStyleLinearHorizontalBarItem1"
		Me.GaugeStyleLinearVerticalBarItem1.Id = 156
		Me.GaugeStyleLinearVerticalBarItem1.Name = "GaugeStyleLinearVerticalBarItem1"
		Me.GaugeShowCaptionsBarItem1.Id = 157
		Me.GaugeShowCaptionsBarItem1.Name = "GaugeShowCaptionsBarItem1"
		Me.ImageLoadBarItem1.Id = 158
		Me.ImageLoadBarItem1.Name = "ImageLoadBarItem1"
		Me.ImageImportBarItem1.Id = 159
		Me.ImageImportBarItem1.Name = "ImageImportBarItem1"
		Me.ImageSizeModeClipBarItem1.Id = 160
		Me.ImageSizeModeClipBarItem1.Name = "ImageSizeModeClipBarItem1"
		Me.ImageSizeModeStretchBarItem1.Id = 161
		Me.ImageSizeModeStretchBarItem1.Name = "ImageSizeModeStretchBarItem1"
		Me.ImageSizeModeSqueezeBarItem1.Id = 162
		Me.ImageSizeModeSqueezeBarItem1.Name = "ImageSizeModeSqueezeBarItem1"
		Me.ImageSizeModeZoomBarItem1.Id = 163
		Me.ImageSizeModeZoomBarItem1.Name = "ImageSizeModeZoomBarItem1"
		Me.ImageAlignmentTopLeftBarItem1.Id = 164
		Me.ImageAlignmentTopLeftBarItem1.Name = "ImageAlignmentTopLeftBarItem1"
		Me.ImageAlignmentTopLeftBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentCenterLeftBarItem1.Id = 165
		Me.ImageAlignmentCenterLeftBarItem1.Name = "ImageAlignmentCenterLeftBarItem1"
		Me.ImageAlignmentCenterLeftBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentBottomLeftBarItem1.Id = 166
		Me.ImageAlignmentBottomLeftBarItem1.Name = "ImageAlignmentBottomLeftBarItem1"
		Me.ImageAlignmentBottomLeftBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentTopCenterBarItem1.Id = 167
		Me.ImageAlignmentTopCenterBarItem1.Name = "ImageAlignmentTopCenterBarItem1"
		Me.ImageAlignmentTopCenterBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentCenterCenterBarItem1.Id = 168
		Me.ImageAlignmentCenterCenterBarItem1.Name = "ImageAlignmentCenterCenterBarItem1"
		Me.ImageAlignmentCenterCenterBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentBottomCenterBarItem1.Id = 169
		Me.ImageAlignmentBottomCenterBarItem1.Name = "ImageAlignmentBottomCenterBarItem1"
		Me.ImageAlignmentBottomCenterBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentTopRightBarItem1.Id = 170
		Me.ImageAlignmentTopRightBarItem1.Name = "ImageAlignmentTopRightBarItem1"
		Me.ImageAlignmentTopRightBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentCenterRightBarItem1.Id = 171
		Me.ImageAlignmentCenterRightBarItem1.Name = "ImageAlignmentCenterRightBarItem1"
		Me.ImageAlignmentCenterRightBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.ImageAlignmentBottomRightBarItem1.Id = 172
		Me.ImageAlignmentBottomRightBarItem1.Name = "ImageAlignmentBottomRightBarItem1"
		Me.ImageAlignmentBottomRightBarItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
		Me.TextBoxEditTextBarItem1.Id = 173
		Me.TextBoxEditTextBarItem1.Name = "TextBoxEditTextBarItem1"
		Me.TextBoxInsertFieldBarItem1.Id = 174
		Me.TextBoxInsertFieldBarItem1.Name = "TextBoxInsertFieldBarItem1"
		Me.RangeFilterEditDateTimePeriodsBarItem1.Id = 176
		Me.RangeFilterEditDateTimePeriodsBarItem1.Name = "RangeFilterEditDateTimePeriodsBarItem1"
		Me.ComboBoxStandardTypeBarItem1.Id = 186
		Me.ComboBoxStandardTypeBarItem1.Name = "ComboBoxStandardTypeBarItem1"
		Me.ComboBoxCheckedTypeBarItem1.Id = 187
		Me.ComboBoxCheckedTypeBarItem1.Name = "ComboBoxCheckedTypeBarItem1"
		Me.ListBoxCheckedTypeBarItem1.Id = 188
		Me.ListBoxCheckedTypeBarItem1.Name = "ListBoxCheckedTypeBarItem1"
		Me.ListBoxRadioTypeBarItem1.Id = 189
		Me.ListBoxRadioTypeBarItem1.Name = "ListBoxRadioTypeBarItem1"
		Me.TreeViewAutoExpandBarItem1.Id = 190
		Me.TreeViewAutoExpandBarItem1.Name = "TreeViewAutoExpandBarItem1"
		Me.FilterElementShowAllValueBarItem1.Id = 191
		Me.FilterElementShowAllValueBarItem1.Name = "FilterElementShowAllValueBarItem1"
		Me.MapLoadBarItem1.Id = 192
		Me.MapLoadBarItem1.Name = "MapLoadBarItem1"
		Me.MapImportBarItem1.Id = 193
		Me.MapImportBarItem1.Name = "MapImportBarItem1"
		Me.MapDefaultShapefileBarItem1.Id = 194
		Me.MapDefaultShapefileBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.MapWorldCountriesBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapEuropeBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapAsiaBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapNorthAmericaBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapSouthAmericaBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapAfricaBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapUSABarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MapCanadaBarItem1)})
		Me.MapDefaultShapefileBarItem1.Name = "MapDefaultShapefileBarItem1"
		Me.MapDefaultShapefileBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.MapWorldCountriesBarItem1.Id = 195
		Me.MapWorldCountriesBarItem1.Name = "MapWorldCountriesBarItem1"
		Me.MapEuropeBarItem1.Id = 196
		Me.MapEuropeBarItem1.Name = "MapEuropeBarItem1"
		Me.MapAsiaBarItem1.Id = 197
		Me.MapAsiaBarItem1.Name = "MapAsiaBarItem1"
		Me.MapNorthAmericaBarItem1.Id = 198
		Me.MapNorthAmericaBarItem1.Name = "MapNorthAmericaBarItem1"
		Me.MapSouthAmericaBarItem1.Id = 199
		Me.MapSouthAmericaBarItem1.Name = "MapSouthAmericaBarItem1"
		Me.MapAfricaBarItem1.Id = 200
		Me.MapAfricaBarItem1.Name = "MapAfricaBarItem1"
		Me.MapUSABarItem1.Id = 201
		Me.MapUSABarItem1.Name = "MapUSABarItem1"
		Me.MapCanadaBarItem1.Id = 202
		Me.MapCanadaBarItem1.Name = "MapCanadaBarItem1"
		Me.MapLockNavigationBarItem1.Id = 203
		Me.MapLockNavigationBarItem1.Name = "MapLockNavigationBarItem1"
		Me.MapFullExtentBarItem1.Id = 204
		Me.MapFullExtentBarItem1.Name = "MapFullExtentBarItem1"
		Me.ChoroplethMapShapeLabelsAttributeBarItem1.Id = 205
		Me.ChoroplethMapShapeLabelsAttributeBarItem1.Name = "ChoroplethMapShapeLabelsAttributeBarItem1"
		Me.MapShapeTitleAttributeBarItem1.Id = 206
		Me.MapShapeTitleAttributeBarItem1.Name = "MapShapeTitleAttributeBarItem1"
		Me.MapShowLegendBarItem1.Id = 207
		Me.MapShowLegendBarItem1.Name = "MapShowLegendBarItem1"
		Me.ChangeWeightedLegendTypeBarItem1.Id = 209
		Me.ChangeWeightedLegendTypeBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.WeightedLegendNoneBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.WeightedLegendLinearBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.WeightedLegendNestedBarItem1)})
		Me.ChangeWeightedLegendTypeBarItem1.Name = "ChangeWeightedLegendTypeBarItem1"
		Me.ChangeWeightedLegendTypeBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
		Me.WeightedLegendNoneBarItem1.Id = 210
		Me.WeightedLegendNoneBarItem1.Name = "WeightedLegendNoneBarItem1"
		Me.WeightedLegendLinearBarItem1.Id = 211
		Me.WeightedLegendLinearBarItem1.Name = "WeightedLegendLinearBarItem1"
		Me.WeightedLegendNestedBarItem1.Id = 212
		Me.WeightedLegendNestedBarItem1.Name = "WeightedLegendNestedBarItem1"
		Me.PieMapIsWeightedBarItem1.Id = 214
		Me.PieMapIsWeightedBarItem1.Name = "PieMapIsWeightedBarItem1"
		Me.UseGlobalColorsBarItem1.Id = 215
		Me.UseGlobalColorsBarItem1.Name = "UseGlobalColorsBarItem1"
		Me.UseLocalColorsBarItem1.Id = 216
		Me.UseLocalColorsBarItem1.Name = "UseLocalColorsBarItem1"
		Me.EditActualColorsBarItem1.Id = 217
		Me.EditActualColorsBarItem1.Name = "EditActualColorsBarItem1"
		Me.UndoItem1.Enabled = False
		Me.UndoItem1.Id = 225
		Me.UndoItem1.Name = "UndoItem1"
		Me.RedoItem1.Enabled = False
		Me.RedoItem1.Id = 226
		Me.RedoItem1.Name = "RedoItem1"
		Me.FileOpenItem1.Enabled = False
		Me.FileOpenItem1.Id = 227
		Me.FileOpenItem1.Name = "FileOpenItem1"
		Me.PasteItem1.Enabled = False
		Me.PasteItem1.Id = 228
		Me.PasteItem1.Name = "PasteItem1"
		Me.CutItem1.Enabled = False
		Me.CutItem1.Id = 229
		Me.CutItem1.Name = "CutItem1"
		Me.CopyItem1.Enabled = False
		Me.CopyItem1.Id = 230
		Me.CopyItem1.Name = "CopyItem1"
		Me.PasteSpecialItem1.Enabled = False
		Me.PasteSpecialItem1.Id = 231
		Me.PasteSpecialItem1.Name = "PasteSpecialItem1"
		Me.BarButtonGroup1.Id = 218
		Me.BarButtonGroup1.ItemLinks.Add(Me.ChangeFontNameItem1)
		Me.BarButtonGroup1.ItemLinks.Add(Me.ChangeFontSizeItem1)
		Me.BarButtonGroup1.ItemLinks.Add(Me.FontSizeIncreaseItem1)
		Me.BarButtonGroup1.ItemLinks.Add(Me.FontSizeDecreaseItem1)
		Me.BarButtonGroup1.Name = "BarButtonGroup1"
		Me.BarButtonGroup1.Tag = "{97BBE334-159B-44d9-A168-0411957565E8}"
		Me.ChangeFontNameItem1.Edit = Me.RepositoryItemFontEdit1
		Me.ChangeFontNameItem1.Enabled = False
		Me.ChangeFontNameItem1.Id = 232
		Me.ChangeFontNameItem1.Name = "ChangeFontNameItem1"
		Me.RepositoryItemFontEdit1.AutoHeight = False
		Me.RepositoryItemFontEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
		Me.RepositoryItemFontEdit1.Name = "RepositoryItemFontEdit1"
		Me.ChangeFontSizeItem1.Edit = Me.RepositoryItemRichEditFontSizeEdit1
		Me.ChangeFontSizeItem1.Enabled = False
		Me.ChangeFontSizeItem1.Id = 233
		Me.ChangeFontSizeItem1.Name = "ChangeFontSizeItem1"
		Me.RepositoryItemRichEditFontSizeEdit1.AutoHeight = False
		Me.RepositoryItemRichEditFontSizeEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
		Me.RepositoryItemRichEditFontSizeEdit1.Control = Nothing
		Me.RepositoryItemRichEditFontSizeEdit1.Name = "RepositoryItemRichEditFontSizeEdit1"
		Me.FontSizeIncreaseItem1.Enabled = False
		Me.FontSizeIncreaseItem1.Id = 234
		Me.FontSizeIncreaseItem1.Name = "FontSizeIncreaseItem1"
		Me.FontSizeDecreaseItem1.Enabled = False
		Me.FontSizeDecreaseItem1.Id = 235
		Me.FontSizeDecreaseItem1.Name = "FontSizeDecreaseItem1"
		Me.BarButtonGroup2.Id = 219
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontBoldItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontItalicItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontUnderlineItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontDoubleUnderlineItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontStrikeoutItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontDoubleStrikeoutItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontSuperscriptItem1)
		Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontSubscriptItem1)
		Me.BarButtonGroup2.Name = "BarButtonGroup2"
		Me.BarButtonGroup2.Tag = "{433DA7F0-03E2-4650-9DB5-66DD92D16E39}"
		Me.ToggleFontBoldItem1.Enabled = False
		Me.ToggleFontBoldItem1.Id = 236
		Me.ToggleFontBoldItem1.Name = "ToggleFontBoldItem1"
		Me.ToggleFontItalicItem1.Enabled = False
		Me.ToggleFontItalicItem1.Id = 237
		Me.ToggleFontItalicItem1.Name = "ToggleFontItalicItem1"
		Me.ToggleFontUnderlineItem1.Enabled = False
		Me.ToggleFontUnderlineItem1.Id = 238
		Me.ToggleFontUnderlineItem1.Name = "ToggleFontUnderlineItem1"
		Me.ToggleFontDoubleUnderlineItem1.Enabled = False
		Me.ToggleFontDoubleUnderlineItem1.Id = 239
		Me.ToggleFontDoubleUnderlineItem1.Name = "ToggleFontDoubleUnderlineItem1"
		Me.ToggleFontStrikeoutItem1.Enabled = False
		Me.ToggleFontStrikeoutItem1.Id = 240
	End Sub

	Friend WithEvents InsertGeoPointMapBarSubItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents InsertGeoPointMapBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertBubbleMapBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertPieMapBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertRangeFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertImagesBarSubItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents InsertImageBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertBoundImageBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertTextBoxBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents InsertGroupBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DuplicateItemBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DeleteItemBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents RemoveDataItemsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents TransposeItemBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents EditRulesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DeleteGroupBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DashboardTitleBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents SetCurrencyCultureBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DashboardColorSchemeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DashboardAutomaticUpdatesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents UpdateDataBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DashboardSkinsBarItem1 As DevExpress.XtraBars.RibbonGalleryBarItem
	Friend WithEvents EditFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ClearFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MasterFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MultipleValuesMasterFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents DrillDownBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GroupMasterFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GroupIgnoreMasterFilterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents IgnoreMasterFiltersBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents CrossDataSourceFilteringBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartTargetDimensionsArgumentsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartTargetDimensionsSeriesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartTargetDimensionsPointsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieTargetDimensionsArgumentsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieTargetDimensionsSeriesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieTargetDimensionsPointsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GeoPointMapClusterizationBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ContentAutoArrangeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ContentArrangeInColumnsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ContentArrangeInRowsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
	Friend WithEvents ContentArrangementCountBarItem1 As DevExpress.XtraBars.BarEditItem
	Friend WithEvents GridHorizontalLinesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridVerticalLinesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridBandedRowsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridMergeCellsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridColumnHeadersBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridWordWrapBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridAutoFitToContentsColumnWidthModeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GridAutoFitToGridColumnWidthModeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ManualGridColumnWidthModeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartRotateBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartXAxisSettingsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartYAxisSettingsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ScatterChartRotateBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ScatterChartXAxisSettingsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ScatterChartYAxisSettingsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ScatterChartPointLabelOptionsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChartShowLegendBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ScatterChartShowLegendBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsBarItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents PieLabelsDataLabelsNoneBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelArgumentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsValueBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsArgumentAndValueBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsValueAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsArgumentAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsDataLabelsArgumentValueAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieTooltipsBarItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents PieLabelsTooltipsNoneBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsArgumentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsValueBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsArgumentAndValueBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsValueAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsArgumentAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieLabelsTooltipsArgumentValueAndPercentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieStylePieBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieStyleDonutBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieShowCaptionsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleFullCircularBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleHalfCircularBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleLeftQuarterCircularBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleRightQuarterCircularBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleThreeForthCircularBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleLinearHorizontalBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeStyleLinearVerticalBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents GaugeShowCaptionsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageLoadBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageImportBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageSizeModeClipBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageSizeModeStretchBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageSizeModeSqueezeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageSizeModeZoomBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentTopLeftBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentCenterLeftBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentBottomLeftBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentTopCenterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentCenterCenterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentBottomCenterBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentTopRightBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentCenterRightBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ImageAlignmentBottomRightBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents TextBoxEditTextBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents TextBoxInsertFieldBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents RangeFilterEditDateTimePeriodsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ComboBoxStandardTypeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ComboBoxCheckedTypeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ListBoxCheckedTypeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ListBoxRadioTypeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents TreeViewAutoExpandBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents FilterElementShowAllValueBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapLoadBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapImportBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapDefaultShapefileBarItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents MapWorldCountriesBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapEuropeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapAsiaBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapNorthAmericaBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapSouthAmericaBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapAfricaBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapUSABarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapCanadaBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapLockNavigationBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapFullExtentBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChoroplethMapShapeLabelsAttributeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapShapeTitleAttributeBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents MapShowLegendBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents ChangeWeightedLegendTypeBarItem1 As DevExpress.XtraBars.BarSubItem
	Friend WithEvents WeightedLegendNoneBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents WeightedLegendLinearBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents WeightedLegendNestedBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents PieMapIsWeightedBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents UseGlobalColorsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents UseLocalColorsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents EditActualColorsBarItem1 As DevExpress.XtraBars.BarButtonItem
	Friend WithEvents UndoItem1 As DevExpress.XtraRichEdit.UI.UndoItem
	Friend WithEvents RedoItem1 As DevExpress.XtraRichEdit.UI.RedoItem
	Friend WithEvents FileOpenItem1 As DevExpress.XtraRichEdit.UI.FileOpenItem
	Friend WithEvents PasteItem1 As DevExpress.XtraRichEdit.UI.PasteItem
	Friend WithEvents CutItem1 As DevExpress.XtraRichEdit.UI.CutItem
	Friend WithEvents CopyItem1 As DevExpress.XtraRichEdit.UI.CopyItem
	Friend WithEvents PasteSpecialItem1 As DevExpress.XtraRichEdit.UI.PasteSpecialItem
	Friend WithEvents BarButtonGroup1 As DevExpress.XtraBars.BarButtonGroup
	Friend WithEvents ChangeFontNameItem1 As DevExpress.XtraRichEdit.UI.ChangeFontNameItem
	Friend WithEvents RepositoryItemFontEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemFontEdit
	Friend WithEvents ChangeFontSizeItem1 As DevExpress.XtraRichEdit.UI.ChangeFontSizeItem
	Friend WithEvents RepositoryItemRichEditFontSizeEdit1 As DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit
	Friend WithEvents FontSizeIncreaseItem1 As DevExpress.XtraRichEdit.UI.FontSizeIncreaseItem
	Friend WithEvents FontSizeDecreaseItem1 As DevExpress.XtraRichEdit.UI.FontSizeDecreaseItem
	Friend WithEvents BarButtonGroup2 As DevExpress.XtraBars.BarButtonGroup
	Friend WithEvents ToggleFontBoldItem1 As DevExpress.XtraRichEdit.UI.ToggleFontBoldItem
	Friend WithEvents ToggleFontItalicItem1 As DevExpress.XtraRichEdit.UI.ToggleFontItalicItem
	Friend WithEvents ToggleFontUnderlineItem1 As DevExpress.XtraRichEdit.UI.ToggleFontUnderlineItem
	Friend WithEvents ToggleFontDoubleUnderlineItem1 As DevExpress.XtraRichEdit.UI.ToggleFontDoubleUnderlineItem
	Friend WithEvents ToggleFontStrikeoutItem1 As DevExpress.XtraRichEdit.UI.ToggleFontStrikeoutItem
	Friend WithEvents ToggleFontDoubleStrikeoutItem1 As DevExpress.XtraRichEdit.UI.ToggleFontDoubleStrikeoutItem
	Friend WithEvents ToggleFontSuperscriptItem1 As DevExpress.XtraRichEdit.UI.ToggleFontSuperscriptItem
	Friend WithEvents ToggleFontSubscriptItem1 As DevExpress.XtraRichEdit.UI.ToggleFontSubscriptItem

End Class
