Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart9()
        CommonItemDesignRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup6.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup6.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup6.Name = "CommonItemDesignRibbonPageGroup6"
        ContentArrangementRibbonPageGroup3.AllowTextClipping = False
        ContentArrangementRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        ContentArrangementRibbonPageGroup3.ItemLinks.Add(ContentAutoArrangeBarItem1)
        ContentArrangementRibbonPageGroup3.ItemLinks.Add(ContentArrangeInColumnsBarItem1)
        ContentArrangementRibbonPageGroup3.ItemLinks.Add(ContentArrangeInRowsBarItem1)
        ContentArrangementRibbonPageGroup3.ItemLinks.Add(ContentArrangementCountBarItem1)
        ContentArrangementRibbonPageGroup3.Name = "ContentArrangementRibbonPageGroup3"
        RangeFilterToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        RangeFilterToolsRibbonPageCategory1.Name = "RangeFilterToolsRibbonPageCategory1"
        RangeFilterToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage8, DashboardItemDesignRibbonPage10})
        RangeFilterToolsRibbonPageCategory1.Visible = False
        DataRibbonPage8.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup8, InteractivitySettingsRibbonPageGroup8})
        DataRibbonPage8.Name = "DataRibbonPage8"
        DataRibbonPage8.Visible = False
        FilteringRibbonPageGroup8.AllowTextClipping = False
        FilteringRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup8.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup8.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup8.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup8.Name = "FilteringRibbonPageGroup8"
        InteractivitySettingsRibbonPageGroup8.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup8.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup8.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup8.Name = "InteractivitySettingsRibbonPageGroup8"
        DashboardItemDesignRibbonPage10.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup10, RangeFilterSeriesTypeRibbonPageGroup1, RangeFilterInteractivityRibbonPageGroup1, ColoringOptionsRibbonPageGroup4})
        DashboardItemDesignRibbonPage10.Name = "DashboardItemDesignRibbonPage10"
        DashboardItemDesignRibbonPage10.Visible = False
        CommonItemDesignRibbonPageGroup10.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup10.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup10.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup10.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup10.Name = "CommonItemDesignRibbonPageGroup10"
        RangeFilterSeriesTypeRibbonPageGroup1.AllowTextClipping = False
        RangeFilterSeriesTypeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        RangeFilterSeriesTypeRibbonPageGroup1.ItemLinks.Add(GalleryRangeFilterSeriesTypeItem1)
        RangeFilterSeriesTypeRibbonPageGroup1.Name = "RangeFilterSeriesTypeRibbonPageGroup1"
        RangeFilterInteractivityRibbonPageGroup1.AllowTextClipping = False
        RangeFilterInteractivityRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        RangeFilterInteractivityRibbonPageGroup1.ItemLinks.Add(RangeFilterEditDateTimePeriodsBarItem1)
        RangeFilterInteractivityRibbonPageGroup1.Name = "RangeFilterInteractivityRibbonPageGroup1"
        ColoringOptionsRibbonPageGroup4.AllowTextClipping = False
        ColoringOptionsRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        ColoringOptionsRibbonPageGroup4.ItemLinks.Add(UseGlobalColorsBarItem1)
        ColoringOptionsRibbonPageGroup4.ItemLinks.Add(UseLocalColorsBarItem1)
        ColoringOptionsRibbonPageGroup4.ItemLinks.Add(EditActualColorsBarItem1)
        ColoringOptionsRibbonPageGroup4.Name = "ColoringOptionsRibbonPageGroup4"
        ChoroplethMapToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        ChoroplethMapToolsRibbonPageCategory1.Name = "ChoroplethMapToolsRibbonPageCategory1"
        ChoroplethMapToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage9, DashboardItemDesignRibbonPage12})
        ChoroplethMapToolsRibbonPageCategory1.Visible = False
        DataRibbonPage9.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup9, MasterFilterRibbonPageGroup7, InteractivitySettingsRibbonPageGroup9})
        DataRibbonPage9.Name = "DataRibbonPage9"
        DataRibbonPage9.Visible = False
        FilteringRibbonPageGroup9.AllowTextClipping = False
        FilteringRibbonPageGroup9.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup9.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup9.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup9.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup9.Name = "FilteringRibbonPageGroup9"
        MasterFilterRibbonPageGroup7.AllowTextClipping = False
        MasterFilterRibbonPageGroup7.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MasterFilterRibbonPageGroup7.ItemLinks.Add(MasterFilterBarItem1)
        MasterFilterRibbonPageGroup7.ItemLinks.Add(MultipleValuesMasterFilterBarItem1)
        MasterFilterRibbonPageGroup7.Name = "MasterFilterRibbonPageGroup7"
        InteractivitySettingsRibbonPageGroup9.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup9.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup9.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup9.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup9.Name = "InteractivitySettingsRibbonPageGroup9"
        DashboardItemDesignRibbonPage12.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup12, MapShapefileRibbonPageGroup1, MapNavigationPageGroup1, MapShapeLabelsAttributePageGroup1, MapLegendPositionPageGroup1})
        DashboardItemDesignRibbonPage12.Name = "DashboardItemDesignRibbonPage12"
        DashboardItemDesignRibbonPage12.Visible = False
        CommonItemDesignRibbonPageGroup12.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup12.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup12.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup12.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup12.Name = "CommonItemDesignRibbonPageGroup12"
        MapShapefileRibbonPageGroup1.AllowTextClipping = False
        MapShapefileRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapefileRibbonPageGroup1.ItemLinks.Add(MapLoadBarItem1)
        MapShapefileRibbonPageGroup1.ItemLinks.Add(MapImportBarItem1)
        MapShapefileRibbonPageGroup1.ItemLinks.Add(MapDefaultShapefileBarItem1)
        MapShapefileRibbonPageGroup1.Name = "MapShapefileRibbonPageGroup1"
        MapNavigationPageGroup1.AllowTextClipping = False
        MapNavigationPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapNavigationPageGroup1.ItemLinks.Add(MapLockNavigationBarItem1)
        MapNavigationPageGroup1.ItemLinks.Add(MapFullExtentBarItem1)
        MapNavigationPageGroup1.Name = "MapNavigationPageGroup1"
        MapShapeLabelsAttributePageGroup1.AllowTextClipping = False
        MapShapeLabelsAttributePageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapeLabelsAttributePageGroup1.ItemLinks.Add(ChoroplethMapShapeLabelsAttributeBarItem1)
        MapShapeLabelsAttributePageGroup1.Name = "MapShapeLabelsAttributePageGroup1"
        MapLegendPositionPageGroup1.AllowTextClipping = False
        MapLegendPositionPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapLegendPositionPageGroup1.ItemLinks.Add(MapShowLegendBarItem1)
        MapLegendPositionPageGroup1.ItemLinks.Add(GalleryMapLegendPositionItem1)
        MapLegendPositionPageGroup1.Name = "MapLegendPositionPageGroup1"
        GeoPointMapToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        GeoPointMapToolsRibbonPageCategory1.Name = "GeoPointMapToolsRibbonPageCategory1"
        GeoPointMapToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage10, DashboardItemDesignRibbonPage13})
        GeoPointMapToolsRibbonPageCategory1.Visible = False
        DataRibbonPage10.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup10, MasterFilterRibbonPageGroup8, InteractivitySettingsRibbonPageGroup10, GeoPointMapClusterizationRibbonPageGroup1})
        DataRibbonPage10.Name = "DataRibbonPage10"
        DataRibbonPage10.Visible = False
        FilteringRibbonPageGroup10.AllowTextClipping = False
        FilteringRibbonPageGroup10.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup10.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup10.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup10.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup10.Name = "FilteringRibbonPageGroup10"
        MasterFilterRibbonPageGroup8.AllowTextClipping = False
        MasterFilterRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MasterFilterRibbonPageGroup8.ItemLinks.Add(MasterFilterBarItem1)
        MasterFilterRibbonPageGroup8.ItemLinks.Add(MultipleValuesMasterFilterBarItem1)
        MasterFilterRibbonPageGroup8.Name = "MasterFilterRibbonPageGroup8"
        InteractivitySettingsRibbonPageGroup10.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup10.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup10.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup10.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup10.Name = "InteractivitySettingsRibbonPageGroup10"
        GeoPointMapClusterizationRibbonPageGroup1.AllowTextClipping = False
        GeoPointMapClusterizationRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        GeoPointMapClusterizationRibbonPageGroup1.ItemLinks.Add(GeoPointMapClusterizationBarItem1)
        GeoPointMapClusterizationRibbonPageGroup1.Name = "GeoPointMapClusterizationRibbonPageGroup1"
        DashboardItemDesignRibbonPage13.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup13, MapShapefileRibbonPageGroup2, MapNavigationPageGroup2, MapShapeLabelsAttributePageGroup2})
        DashboardItemDesignRibbonPage13.Name = "DashboardItemDesignRibbonPage13"
        DashboardItemDesignRibbonPage13.Visible = False
        CommonItemDesignRibbonPageGroup13.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup13.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup13.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup13.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup13.Name = "CommonItemDesignRibbonPageGroup13"
        MapShapefileRibbonPageGroup2.AllowTextClipping = False
        MapShapefileRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapefileRibbonPageGroup2.ItemLinks.Add(MapLoadBarItem1)
        MapShapefileRibbonPageGroup2.ItemLinks.Add(MapImportBarItem1)
        MapShapefileRibbonPageGroup2.ItemLinks.Add(MapDefaultShapefileBarItem1)
        MapShapefileRibbonPageGroup2.Name = "MapShapefileRibbonPageGroup2"
        MapNavigationPageGroup2.AllowTextClipping = False
        MapNavigationPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapNavigationPageGroup2.ItemLinks.Add(MapLockNavigationBarItem1)
        MapNavigationPageGroup2.ItemLinks.Add(MapFullExtentBarItem1)
        MapNavigationPageGroup2.Name = "MapNavigationPageGroup2"
        MapShapeLabelsAttributePageGroup2.AllowTextClipping = False
        MapShapeLabelsAttributePageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapeLabelsAttributePageGroup2.ItemLinks.Add(MapShapeTitleAttributeBarItem1)
        MapShapeLabelsAttributePageGroup2.Name = "MapShapeLabelsAttributePageGroup2"
        BubbleMapToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        BubbleMapToolsRibbonPageCategory1.Name = "BubbleMapToolsRibbonPageCategory1"
        BubbleMapToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage11, DashboardItemDesignRibbonPage14})
        BubbleMapToolsRibbonPageCategory1.Visible = False
        DataRibbonPage11.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup11, MasterFilterRibbonPageGroup9, InteractivitySettingsRibbonPageGroup11, GeoPointMapClusterizationRibbonPageGroup2})
        DataRibbonPage11.Name = "DataRibbonPage11"
        DataRibbonPage11.Visible = False
        FilteringRibbonPageGroup11.AllowTextClipping = False
        FilteringRibbonPageGroup11.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup11.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup11.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup11.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup11.Name = "FilteringRibbonPageGroup11"
        MasterFilterRibbonPageGroup9.AllowTextClipping = False
        MasterFilterRibbonPageGroup9.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MasterFilterRibbonPageGroup9.ItemLinks.Add(MasterFilterBarItem1)
        MasterFilterRibbonPageGroup9.ItemLinks.Add(MultipleValuesMasterFilterBarItem1)
        MasterFilterRibbonPageGroup9.Name = "MasterFilterRibbonPageGroup9"
        InteractivitySettingsRibbonPageGroup11.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup11.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup11.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup11.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup11.Name = "InteractivitySettingsRibbonPageGroup11"
        GeoPointMapClusterizationRibbonPageGroup2.AllowTextClipping = False
        GeoPointMapClusterizationRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        GeoPointMapClusterizationRibbonPageGroup2.ItemLinks.Add(GeoPointMapClusterizationBarItem1)
        GeoPointMapClusterizationRibbonPageGroup2.Name = "GeoPointMapClusterizationRibbonPageGroup2"
        DashboardItemDesignRibbonPage14.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup14, MapShapefileRibbonPageGroup3, MapNavigationPageGroup3, MapShapeLabelsAttributePageGroup3, MapLegendPositionPageGroup2, WeightedLegendPageGroup1})
        DashboardItemDesignRibbonPage14.Name = "DashboardItemDesignRibbonPage14"
        DashboardItemDesignRibbonPage14.Visible = False
        CommonItemDesignRibbonPageGroup14.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup14.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup14.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup14.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup14.Name = "CommonItemDesignRibbonPageGroup14"
        MapShapefileRibbonPageGroup3.AllowTextClipping = False
        MapShapefileRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapefileRibbonPageGroup3.ItemLinks.Add(MapLoadBarItem1)
        MapShapefileRibbonPageGroup3.ItemLinks.Add(MapImportBarItem1)
        MapShapefileRibbonPageGroup3.ItemLinks.Add(MapDefaultShapefileBarItem1)
        MapShapefileRibbonPageGroup3.Name = "MapShapefileRibbonPageGroup3"
        MapNavigationPageGroup3.AllowTextClipping = False
        MapNavigationPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapNavigationPageGroup3.ItemLinks.Add(MapLockNavigationBarItem1)
        MapNavigationPageGroup3.ItemLinks.Add(MapFullExtentBarItem1)
        MapNavigationPageGroup3.Name = "MapNavigationPageGroup3"
        MapShapeLabelsAttributePageGroup3.AllowTextClipping = False
        MapShapeLabelsAttributePageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapeLabelsAttributePageGroup3.ItemLinks.Add(MapShapeTitleAttributeBarItem1)
        MapShapeLabelsAttributePageGroup3.Name = "MapShapeLabelsAttributePageGroup3"
        MapLegendPositionPageGroup2.AllowTextClipping = False
        MapLegendPositionPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapLegendPositionPageGroup2.ItemLinks.Add(MapShowLegendBarItem1)
        MapLegendPositionPageGroup2.ItemLinks.Add(GalleryMapLegendPositionItem1)
        MapLegendPositionPageGroup2.Name = "MapLegendPositionPageGroup2"
        WeightedLegendPageGroup1.AllowTextClipping = False
        WeightedLegendPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        WeightedLegendPageGroup1.ItemLinks.Add(ChangeWeightedLegendTypeBarItem1)
        WeightedLegendPageGroup1.ItemLinks.Add(GalleryWeightedLegendPositionItem1)
        WeightedLegendPageGroup1.Name = "WeightedLegendPageGroup1"
        PieMapToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        PieMapToolsRibbonPageCategory1.Name = "PieMapToolsRibbonPageCategory1"
        PieMapToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage12, DashboardItemDesignRibbonPage15})
        PieMapToolsRibbonPageCategory1.Visible = False
        DataRibbonPage12.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup12, MasterFilterRibbonPageGroup10, InteractivitySettingsRibbonPageGroup12, GeoPointMapClusterizationRibbonPageGroup3})
        DataRibbonPage12.Name = "DataRibbonPage12"
        DataRibbonPage12.Visible = False
        FilteringRibbonPageGroup12.AllowTextClipping = False
        FilteringRibbonPageGroup12.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup12.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup12.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup12.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup12.Name = "FilteringRibbonPageGroup12"
        MasterFilterRibbonPageGroup10.AllowTextClipping = False
        MasterFilterRibbonPageGroup10.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MasterFilterRibbonPageGroup10.ItemLinks.Add(MasterFilterBarItem1)
        MasterFilterRibbonPageGroup10.ItemLinks.Add(MultipleValuesMasterFilterBarItem1)
        MasterFilterRibbonPageGroup10.Name = "MasterFilterRibbonPageGroup10"
        InteractivitySettingsRibbonPageGroup12.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup12.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup12.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup12.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup12.Name = "InteractivitySettingsRibbonPageGroup12"
        GeoPointMapClusterizationRibbonPageGroup3.AllowTextClipping = False
        GeoPointMapClusterizationRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        GeoPointMapClusterizationRibbonPageGroup3.ItemLinks.Add(GeoPointMapClusterizationBarItem1)
        GeoPointMapClusterizationRibbonPageGroup3.Name = "GeoPointMapClusterizationRibbonPageGroup3"
        DashboardItemDesignRibbonPage15.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup15, MapShapefileRibbonPageGroup4, MapNavigationPageGroup4, MapShapeLabelsAttributePageGroup4, MapLegendPositionPageGroup3, WeightedLegendPageGroup2, PieMapOptionsPageGroup1, ColoringOptionsRibbonPageGroup5})
        DashboardItemDesignRibbonPage15.Name = "DashboardItemDesignRibbonPage15"
        DashboardItemDesignRibbonPage15.Visible = False
        CommonItemDesignRibbonPageGroup15.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup15.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup15.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup15.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup15.Name = "CommonItemDesignRibbonPageGroup15"
        MapShapefileRibbonPageGroup4.AllowTextClipping = False
        MapShapefileRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapefileRibbonPageGroup4.ItemLinks.Add(MapLoadBarItem1)
        MapShapefileRibbonPageGroup4.ItemLinks.Add(MapImportBarItem1)
        MapShapefileRibbonPageGroup4.ItemLinks.Add(MapDefaultShapefileBarItem1)
        MapShapefileRibbonPageGroup4.Name = "MapShapefileRibbonPageGroup4"
        MapNavigationPageGroup4.AllowTextClipping = False
        MapNavigationPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapNavigationPageGroup4.ItemLinks.Add(MapLockNavigationBarItem1)
        MapNavigationPageGroup4.ItemLinks.Add(MapFullExtentBarItem1)
        MapNavigationPageGroup4.Name = "MapNavigationPageGroup4"
        MapShapeLabelsAttributePageGroup4.AllowTextClipping = False
        MapShapeLabelsAttributePageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapShapeLabelsAttributePageGroup4.ItemLinks.Add(MapShapeTitleAttributeBarItem1)
        MapShapeLabelsAttributePageGroup4.Name = "MapShapeLabelsAttributePageGroup4"
        MapLegendPositionPageGroup3.AllowTextClipping = False
        MapLegendPositionPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        MapLegendPositionPageGroup3.ItemLinks.Add(MapShowLegendBarItem1)
        MapLegendPositionPageGroup3.ItemLinks.Add(GalleryMapLegendPositionItem1)
        MapLegendPositionPageGroup3.Name = "MapLegendPositionPageGroup3"
        WeightedLegendPageGroup2.AllowTextClipping = False
        WeightedLegendPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        WeightedLegendPageGroup2.ItemLinks.Add(ChangeWeightedLegendTypeBarItem1)
        WeightedLegendPageGroup2.ItemLinks.Add(GalleryWeightedLegendPositionItem1)
        WeightedLegendPageGroup2.Name = "WeightedLegendPageGroup2"
        PieMapOptionsPageGroup1.AllowTextClipping = False
        PieMapOptionsPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        PieMapOptionsPageGroup1.ItemLinks.Add(PieMapIsWeightedBarItem1)
        PieMapOptionsPageGroup1.Name = "PieMapOptionsPageGroup1"
        ColoringOptionsRibbonPageGroup5.AllowTextClipping = False
        ColoringOptionsRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        ColoringOptionsRibbonPageGroup5.ItemLinks.Add(UseGlobalColorsBarItem1)
        ColoringOptionsRibbonPageGroup5.ItemLinks.Add(UseLocalColorsBarItem1)
        ColoringOptionsRibbonPageGroup5.ItemLinks.Add(EditActualColorsBarItem1)
        ColoringOptionsRibbonPageGroup5.Name = "ColoringOptionsRibbonPageGroup5"
        FilterElementToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        FilterElementToolsRibbonPageCategory1.Name = "FilterElementToolsRibbonPageCategory1"
        FilterElementToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {DataRibbonPage13, DashboardItemDesignRibbonPage17})
        FilterElementToolsRibbonPageCategory1.Visible = False
        DataRibbonPage13.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {FilteringRibbonPageGroup13, InteractivitySettingsRibbonPageGroup13})
        DataRibbonPage13.Name = "DataRibbonPage13"
        DataRibbonPage13.Visible = False
        FilteringRibbonPageGroup13.AllowTextClipping = False
        FilteringRibbonPageGroup13.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilteringRibbonPageGroup13.ItemLinks.Add(EditFilterBarItem1)
        FilteringRibbonPageGroup13.ItemLinks.Add(ClearFilterBarItem1)
        FilteringRibbonPageGroup13.ItemLinks.Add(EditVisibleDataFilterBarItem1)
        FilteringRibbonPageGroup13.Name = "FilteringRibbonPageGroup13"
        InteractivitySettingsRibbonPageGroup13.AllowTextClipping = False
        InteractivitySettingsRibbonPageGroup13.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        InteractivitySettingsRibbonPageGroup13.ItemLinks.Add(CrossDataSourceFilteringBarItem1)
        InteractivitySettingsRibbonPageGroup13.ItemLinks.Add(IgnoreMasterFiltersBarItem1)
        InteractivitySettingsRibbonPageGroup13.Name = "InteractivitySettingsRibbonPageGroup13"
        DashboardItemDesignRibbonPage17.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {CommonItemDesignRibbonPageGroup17, FilterElementTypeRibbonPageGroup1, TreeViewLayoutRibbonPageGroup1, FilterElementItemOptionsRibbonPageGroup1, TreeViewOptionsRibbonPageGroup1})
        DashboardItemDesignRibbonPage17.Name = "DashboardItemDesignRibbonPage17"
        DashboardItemDesignRibbonPage17.Visible = False
        CommonItemDesignRibbonPageGroup17.AllowTextClipping = False
        CommonItemDesignRibbonPageGroup17.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        CommonItemDesignRibbonPageGroup17.ItemLinks.Add(ShowItemCaptionBarItem1)
        CommonItemDesignRibbonPageGroup17.ItemLinks.Add(EditItemNamesBarItem1)
        CommonItemDesignRibbonPageGroup17.Name = "CommonItemDesignRibbonPageGroup17"
        FilterElementTypeRibbonPageGroup1.AllowTextClipping = False
        FilterElementTypeRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        FilterElementTypeRibbonPageGroup1.ItemLinks.Add(ComboBoxStandardTypeBarItem1)
        FilterElementTypeRibbonPageGroup1.ItemLinks.Add(ComboBoxCheckedTypeBarItem1)
        FilterElementTypeRibbonPageGroup1.ItemLinks.Add(ListBoxCheckedTypeBarItem1)
        FilterElementTypeRibbonPageGroup1.ItemLinks.Add(ListBoxRadioTypeBarItem1)
        FilterElementTypeRibbonPageGroup1.Name = "FilterElementTypeRibbonPageGroup1"
        FilterElementTypeRibbonPageGroup1.Visible = False
        TreeViewLayoutRibbonPageGroup1.AllowTextClipping = False
        TreeViewLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
        TreeViewLayoutRibbonPageGroup1.ItemLinks.Add(TreeViewAutoExpandBarItem1)
        TreeViewLayoutRibbonPageGroup1.Name = "TreeViewLayoutRibbonPageGroup1"
        TreeViewLayoutRibbonPageGroup1.Visible = False
        FilterElementItemOptionsRibbonPageGroup1.AllowTextClipping = False
        FilterElementItemOptionsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[True]
    End Sub

End Class
