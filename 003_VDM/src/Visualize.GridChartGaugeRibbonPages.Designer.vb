Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart8()
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotColumnTotalsPositionBarItem1)
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotValuesPositionBarItem1)
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotResetLayoutOptionsBarItem1)
        Me.PivotLayoutRibbonPageGroup1.Name = "PivotLayoutRibbonPageGroup1"
        Me.GridToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.GridToolsRibbonPageCategory1.Name = "GridToolsRibbonPageCategory1"
        Me.GridToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage2, Me.DashboardItemDesignRibbonPage1})
        Me.GridToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage2.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup2, Me.MasterFilterRibbonPageGroup1, Me.InteractivitySettingsRibbonPageGroup2})
        Me.DataRibbonPage2.Name = "DataRibbonPage2"
        Me.DataRibbonPage2.Visible = False
        Me.FilteringRibbonPageGroup2.AllowTextClipping = False
        Me.FilteringRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup2.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup2.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup2.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup2.Name = "FilteringRibbonPageGroup2"
        Me.MasterFilterRibbonPageGroup1.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup1.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup1.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup1.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup1.Name = "MasterFilterRibbonPageGroup1"
        Me.InteractivitySettingsRibbonPageGroup2.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup2.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup2.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup2.Name = "InteractivitySettingsRibbonPageGroup2"
        Me.DashboardItemDesignRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup1, Me.GridStyleRibbonPageGroup1, Me.GridLayoutRibbonPageGroup1, Me.GridColumnWidthModeRibbonPageGroup1, Me.GridFilterRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage1.Name = "DashboardItemDesignRibbonPage1"
        Me.DashboardItemDesignRibbonPage1.Visible = False
        Me.CommonItemDesignRibbonPageGroup1.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup1.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup1.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup1.Name = "CommonItemDesignRibbonPageGroup1"
        Me.GridStyleRibbonPageGroup1.AllowTextClipping = False
        Me.GridStyleRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridStyleRibbonPageGroup1.ItemLinks.Add(Me.GridHorizontalLinesBarItem1)
        Me.GridStyleRibbonPageGroup1.ItemLinks.Add(Me.GridVerticalLinesBarItem1)
        Me.GridStyleRibbonPageGroup1.ItemLinks.Add(Me.GridBandedRowsBarItem1)
        Me.GridStyleRibbonPageGroup1.Name = "GridStyleRibbonPageGroup1"
        Me.GridLayoutRibbonPageGroup1.AllowTextClipping = False
        Me.GridLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridLayoutRibbonPageGroup1.ItemLinks.Add(Me.GridMergeCellsBarItem1)
        Me.GridLayoutRibbonPageGroup1.ItemLinks.Add(Me.GridColumnHeadersBarItem1)
        Me.GridLayoutRibbonPageGroup1.ItemLinks.Add(Me.GridWordWrapBarItem1)
        Me.GridLayoutRibbonPageGroup1.Name = "GridLayoutRibbonPageGroup1"
        Me.GridColumnWidthModeRibbonPageGroup1.AllowTextClipping = False
        Me.GridColumnWidthModeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridColumnWidthModeRibbonPageGroup1.ItemLinks.Add(Me.GridAutoFitToContentsColumnWidthModeBarItem1)
        Me.GridColumnWidthModeRibbonPageGroup1.ItemLinks.Add(Me.GridAutoFitToGridColumnWidthModeBarItem1)
        Me.GridColumnWidthModeRibbonPageGroup1.ItemLinks.Add(Me.ManualGridColumnWidthModeBarItem1)
        Me.GridColumnWidthModeRibbonPageGroup1.Name = "GridColumnWidthModeRibbonPageGroup1"
        Me.GridFilterRibbonPageGroup1.AllowTextClipping = False
        Me.GridFilterRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridFilterRibbonPageGroup1.ItemLinks.Add(Me.GridFilterRowBarItem1)
        Me.GridFilterRibbonPageGroup1.ItemLinks.Add(Me.GridUpdateTotalsBarItem1)
        Me.GridFilterRibbonPageGroup1.Name = "GridFilterRibbonPageGroup1"
        Me.ChartToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.ChartToolsRibbonPageCategory1.Name = "ChartToolsRibbonPageCategory1"
        Me.ChartToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage3, Me.DashboardItemDesignRibbonPage2})
        Me.ChartToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage3.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup3, Me.MasterFilterRibbonPageGroup2, Me.InteractivitySettingsRibbonPageGroup3, Me.TargetDimensionsRibbonPageGroup1, Me.IndicatorsRibbonPageGroup1})
        Me.DataRibbonPage3.Name = "DataRibbonPage3"
        Me.DataRibbonPage3.Visible = False
        Me.FilteringRibbonPageGroup3.AllowTextClipping = False
        Me.FilteringRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup3.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup3.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup3.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup3.Name = "FilteringRibbonPageGroup3"
        Me.MasterFilterRibbonPageGroup2.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup2.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup2.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup2.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup2.Name = "MasterFilterRibbonPageGroup2"
        Me.InteractivitySettingsRibbonPageGroup3.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup3.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup3.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup3.Name = "InteractivitySettingsRibbonPageGroup3"
        Me.TargetDimensionsRibbonPageGroup1.AllowTextClipping = False
        Me.TargetDimensionsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TargetDimensionsRibbonPageGroup1.ItemLinks.Add(Me.ChartTargetDimensionsArgumentsBarItem1)
        Me.TargetDimensionsRibbonPageGroup1.ItemLinks.Add(Me.ChartTargetDimensionsSeriesBarItem1)
        Me.TargetDimensionsRibbonPageGroup1.ItemLinks.Add(Me.ChartTargetDimensionsPointsBarItem1)
        Me.TargetDimensionsRibbonPageGroup1.Name = "TargetDimensionsRibbonPageGroup1"
        Me.IndicatorsRibbonPageGroup1.AllowTextClipping = False
        Me.IndicatorsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.IndicatorsRibbonPageGroup1.ItemLinks.Add(Me.IndicatorsSettingsBarItem1)
        Me.IndicatorsRibbonPageGroup1.Name = "IndicatorsRibbonPageGroup1"
        Me.DashboardItemDesignRibbonPage2.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup2, Me.ChartLayoutPageGroup1, Me.ChartLegendPositionPageGroup1, Me.ChartStylePageGroup1, Me.ColoringOptionsRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage2.Name = "DashboardItemDesignRibbonPage2"
        Me.DashboardItemDesignRibbonPage2.Visible = False
        Me.CommonItemDesignRibbonPageGroup2.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup2.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup2.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup2.Name = "CommonItemDesignRibbonPageGroup2"
        Me.ChartLayoutPageGroup1.AllowTextClipping = False
        Me.ChartLayoutPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ChartLayoutPageGroup1.ItemLinks.Add(Me.ChartRotateBarItem1)
        Me.ChartLayoutPageGroup1.ItemLinks.Add(Me.ChartXAxisSettingsBarItem1)
        Me.ChartLayoutPageGroup1.ItemLinks.Add(Me.ChartYAxisSettingsBarItem1)
        Me.ChartLayoutPageGroup1.Name = "ChartLayoutPageGroup1"
        Me.ChartLegendPositionPageGroup1.AllowTextClipping = False
        Me.ChartLegendPositionPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ChartLegendPositionPageGroup1.ItemLinks.Add(Me.ChartShowLegendBarItem1)
        Me.ChartLegendPositionPageGroup1.ItemLinks.Add(Me.GalleryChartLegendPositionItem1)
        Me.ChartLegendPositionPageGroup1.Name = "ChartLegendPositionPageGroup1"
        Me.ChartStylePageGroup1.AllowTextClipping = False
        Me.ChartStylePageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ChartStylePageGroup1.ItemLinks.Add(Me.GalleryChartSeriesTypeItem1)
        Me.ChartStylePageGroup1.Name = "ChartStylePageGroup1"
        Me.ColoringOptionsRibbonPageGroup1.AllowTextClipping = False
        Me.ColoringOptionsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ColoringOptionsRibbonPageGroup1.ItemLinks.Add(Me.UseGlobalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup1.ItemLinks.Add(Me.UseLocalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup1.ItemLinks.Add(Me.EditActualColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup1.Name = "ColoringOptionsRibbonPageGroup1"
        Me.ScatterChartToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.ScatterChartToolsRibbonPageCategory1.Name = "ScatterChartToolsRibbonPageCategory1"
        Me.ScatterChartToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage4, Me.DashboardItemDesignRibbonPage3})
        Me.ScatterChartToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage4.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup4, Me.MasterFilterRibbonPageGroup3, Me.InteractivitySettingsRibbonPageGroup4})
        Me.DataRibbonPage4.Name = "DataRibbonPage4"
        Me.DataRibbonPage4.Visible = False
        Me.FilteringRibbonPageGroup4.AllowTextClipping = False
        Me.FilteringRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup4.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup4.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup4.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup4.Name = "FilteringRibbonPageGroup4"
        Me.MasterFilterRibbonPageGroup3.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup3.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup3.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup3.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup3.Name = "MasterFilterRibbonPageGroup3"
        Me.InteractivitySettingsRibbonPageGroup4.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup4.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup4.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup4.Name = "InteractivitySettingsRibbonPageGroup4"
        Me.DashboardItemDesignRibbonPage3.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup3, Me.ScatterChartLayoutPageGroup1, Me.ScatterChartPointLabelPageGroup1, Me.ScatterChartLegendPositionPageGroup1, Me.ColoringOptionsRibbonPageGroup2})
        Me.DashboardItemDesignRibbonPage3.Name = "DashboardItemDesignRibbonPage3"
        Me.DashboardItemDesignRibbonPage3.Visible = False
        Me.CommonItemDesignRibbonPageGroup3.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup3.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup3.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup3.Name = "CommonItemDesignRibbonPageGroup3"
        Me.ScatterChartLayoutPageGroup1.AllowTextClipping = False
        Me.ScatterChartLayoutPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ScatterChartLayoutPageGroup1.ItemLinks.Add(Me.ScatterChartRotateBarItem1)
        Me.ScatterChartLayoutPageGroup1.ItemLinks.Add(Me.ScatterChartXAxisSettingsBarItem1)
        Me.ScatterChartLayoutPageGroup1.ItemLinks.Add(Me.ScatterChartYAxisSettingsBarItem1)
        Me.ScatterChartLayoutPageGroup1.Name = "ScatterChartLayoutPageGroup1"
        Me.ScatterChartPointLabelPageGroup1.AllowTextClipping = False
        Me.ScatterChartPointLabelPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ScatterChartPointLabelPageGroup1.ItemLinks.Add(Me.ScatterChartPointLabelOptionsBarItem1)
        Me.ScatterChartPointLabelPageGroup1.Name = "ScatterChartPointLabelPageGroup1"
        Me.ScatterChartLegendPositionPageGroup1.AllowTextClipping = False
        Me.ScatterChartLegendPositionPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ScatterChartLegendPositionPageGroup1.ItemLinks.Add(Me.ScatterChartShowLegendBarItem1)
        Me.ScatterChartLegendPositionPageGroup1.ItemLinks.Add(Me.GalleryScatterChartLegendPositionItem1)
        Me.ScatterChartLegendPositionPageGroup1.Name = "ScatterChartLegendPositionPageGroup1"
        Me.ColoringOptionsRibbonPageGroup2.AllowTextClipping = False
        Me.ColoringOptionsRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ColoringOptionsRibbonPageGroup2.ItemLinks.Add(Me.UseGlobalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup2.ItemLinks.Add(Me.UseLocalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup2.ItemLinks.Add(Me.EditActualColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup2.Name = "ColoringOptionsRibbonPageGroup2"
        Me.PiesToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.PiesToolsRibbonPageCategory1.Name = "PiesToolsRibbonPageCategory1"
        Me.PiesToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage5, Me.DashboardItemDesignRibbonPage4})
        Me.PiesToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage5.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup5, Me.MasterFilterRibbonPageGroup4, Me.InteractivitySettingsRibbonPageGroup5, Me.TargetDimensionsRibbonPageGroup2})
        Me.DataRibbonPage5.Name = "DataRibbonPage5"
        Me.DataRibbonPage5.Visible = False
        Me.FilteringRibbonPageGroup5.AllowTextClipping = False
        Me.FilteringRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup5.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup5.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup5.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup5.Name = "FilteringRibbonPageGroup5"
        Me.MasterFilterRibbonPageGroup4.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup4.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup4.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup4.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup4.Name = "MasterFilterRibbonPageGroup4"
        Me.InteractivitySettingsRibbonPageGroup5.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup5.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup5.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup5.Name = "InteractivitySettingsRibbonPageGroup5"
        Me.TargetDimensionsRibbonPageGroup2.AllowTextClipping = False
        Me.TargetDimensionsRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TargetDimensionsRibbonPageGroup2.ItemLinks.Add(Me.PieTargetDimensionsArgumentsBarItem1)
        Me.TargetDimensionsRibbonPageGroup2.ItemLinks.Add(Me.PieTargetDimensionsSeriesBarItem1)
        Me.TargetDimensionsRibbonPageGroup2.ItemLinks.Add(Me.PieTargetDimensionsPointsBarItem1)
        Me.TargetDimensionsRibbonPageGroup2.Name = "TargetDimensionsRibbonPageGroup2"
        Me.DashboardItemDesignRibbonPage4.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup4, Me.ContentArrangementRibbonPageGroup1, Me.PieLabelsRibbonPageGroup1, Me.PieStyleRibbonPageGroup1, Me.ColoringOptionsRibbonPageGroup3})
        Me.DashboardItemDesignRibbonPage4.Name = "DashboardItemDesignRibbonPage4"
        Me.DashboardItemDesignRibbonPage4.Visible = False
        Me.CommonItemDesignRibbonPageGroup4.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup4.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup4.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup4.Name = "CommonItemDesignRibbonPageGroup4"
        Me.ContentArrangementRibbonPageGroup1.AllowTextClipping = False
        Me.ContentArrangementRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ContentArrangementRibbonPageGroup1.ItemLinks.Add(Me.ContentAutoArrangeBarItem1)
        Me.ContentArrangementRibbonPageGroup1.ItemLinks.Add(Me.ContentArrangeInColumnsBarItem1)
        Me.ContentArrangementRibbonPageGroup1.ItemLinks.Add(Me.ContentArrangeInRowsBarItem1)
        Me.ContentArrangementRibbonPageGroup1.ItemLinks.Add(Me.ContentArrangementCountBarItem1)
        Me.ContentArrangementRibbonPageGroup1.Name = "ContentArrangementRibbonPageGroup1"
        Me.PieLabelsRibbonPageGroup1.AllowTextClipping = False
        Me.PieLabelsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PieLabelsRibbonPageGroup1.ItemLinks.Add(Me.PieLabelsDataLabelsBarItem1)
        Me.PieLabelsRibbonPageGroup1.ItemLinks.Add(Me.PieTooltipsBarItem1)
        Me.PieLabelsRibbonPageGroup1.ItemLinks.Add(Me.PieShowCaptionsBarItem1)
        Me.PieLabelsRibbonPageGroup1.ItemLinks.Add(Me.PieLabelPositionBarItem1)
        Me.PieLabelsRibbonPageGroup1.Name = "PieLabelsRibbonPageGroup1"
        Me.PieStyleRibbonPageGroup1.AllowTextClipping = False
        Me.PieStyleRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PieStyleRibbonPageGroup1.ItemLinks.Add(Me.PieStylePieBarItem1)
        Me.PieStyleRibbonPageGroup1.ItemLinks.Add(Me.PieStyleDonutBarItem1)
        Me.PieStyleRibbonPageGroup1.Name = "PieStyleRibbonPageGroup1"
        Me.ColoringOptionsRibbonPageGroup3.AllowTextClipping = False
        Me.ColoringOptionsRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ColoringOptionsRibbonPageGroup3.ItemLinks.Add(Me.UseGlobalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup3.ItemLinks.Add(Me.UseLocalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup3.ItemLinks.Add(Me.EditActualColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup3.Name = "ColoringOptionsRibbonPageGroup3"
        Me.GaugesToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.GaugesToolsRibbonPageCategory1.Name = "GaugesToolsRibbonPageCategory1"
        Me.GaugesToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage6, Me.DashboardItemDesignRibbonPage5})
        Me.GaugesToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage6.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup6, Me.MasterFilterRibbonPageGroup5, Me.InteractivitySettingsRibbonPageGroup6})
        Me.DataRibbonPage6.Name = "DataRibbonPage6"
        Me.DataRibbonPage6.Visible = False
        Me.FilteringRibbonPageGroup6.AllowTextClipping = False
        Me.FilteringRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup6.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup6.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup6.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup6.Name = "FilteringRibbonPageGroup6"
        Me.MasterFilterRibbonPageGroup5.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup5.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup5.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup5.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup5.Name = "MasterFilterRibbonPageGroup5"
        Me.InteractivitySettingsRibbonPageGroup6.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup6.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup6.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup6.Name = "InteractivitySettingsRibbonPageGroup6"
        Me.DashboardItemDesignRibbonPage5.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup5, Me.ContentArrangementRibbonPageGroup2, Me.GaugeStyleRibbonPageGroup1, Me.GaugesLabelsRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage5.Name = "DashboardItemDesignRibbonPage5"
        Me.DashboardItemDesignRibbonPage5.Visible = False
        Me.CommonItemDesignRibbonPageGroup5.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup5.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup5.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup5.Name = "CommonItemDesignRibbonPageGroup5"
        Me.ContentArrangementRibbonPageGroup2.AllowTextClipping = False
        Me.ContentArrangementRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ContentArrangementRibbonPageGroup2.ItemLinks.Add(Me.ContentAutoArrangeBarItem1)
        Me.ContentArrangementRibbonPageGroup2.ItemLinks.Add(Me.ContentArrangeInColumnsBarItem1)
        Me.ContentArrangementRibbonPageGroup2.ItemLinks.Add(Me.ContentArrangeInRowsBarItem1)
        Me.ContentArrangementRibbonPageGroup2.ItemLinks.Add(Me.ContentArrangementCountBarItem1)
        Me.ContentArrangementRibbonPageGroup2.Name = "ContentArrangementRibbonPageGroup2"
        Me.GaugeStyleRibbonPageGroup1.AllowTextClipping = False
        Me.GaugeStyleRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleFullCircularBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleHalfCircularBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleLeftQuarterCircularBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleRightQuarterCircularBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleThreeForthCircularBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleLinearHorizontalBarItem1)
        Me.GaugeStyleRibbonPageGroup1.ItemLinks.Add(Me.GaugeStyleLinearVerticalBarItem1)
        Me.GaugeStyleRibbonPageGroup1.Name = "GaugeStyleRibbonPageGroup1"
        Me.GaugesLabelsRibbonPageGroup1.AllowTextClipping = False
        Me.GaugesLabelsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GaugesLabelsRibbonPageGroup1.ItemLinks.Add(Me.GaugeShowCaptionsBarItem1)
        Me.GaugesLabelsRibbonPageGroup1.Name = "GaugesLabelsRibbonPageGroup1"
        Me.CardsToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.CardsToolsRibbonPageCategory1.Name = "CardsToolsRibbonPageCategory1"
        Me.CardsToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage7, Me.DashboardItemDesignRibbonPage6})
        Me.CardsToolsRibbonPageCategory1.Visible = False
        Me.DataRibbonPage7.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup7, Me.MasterFilterRibbonPageGroup6, Me.InteractivitySettingsRibbonPageGroup7})
        Me.DataRibbonPage7.Name = "DataRibbonPage7"
        Me.DataRibbonPage7.Visible = False
        Me.FilteringRibbonPageGroup7.AllowTextClipping = False
        Me.FilteringRibbonPageGroup7.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup7.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup7.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup7.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup7.Name = "FilteringRibbonPageGroup7"
        Me.MasterFilterRibbonPageGroup6.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup6.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup6.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup6.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup6.Name = "MasterFilterRibbonPageGroup6"
        Me.InteractivitySettingsRibbonPageGroup7.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup7.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup7.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup7.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup7.Name = "InteractivitySettingsRibbonPageGroup7"
        Me.DashboardItemDesignRibbonPage6.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup6, Me.ContentArrangementRibbonPageGroup3})
        Me.DashboardItemDesignRibbonPage6.Name = "DashboardItemDesignRibbonPage6"
        Me.DashboardItemDesignRibbonPage6.Visible = False
        Me.CommonItemDesignRibbonPageGroup6.AllowTextClipping = False
    End Sub

End Class
