' Stands in for DevExpress DashboardWin.Bars: the dashboard designer's ribbon items, pages, groups and backstage items (plain bar items) and the bar controller.
Namespace DevExpress.DashboardWin.Bars
    ''' <summary>
    ''' Each bar item here is a plain XtraBars item with an empty body and no command attached, so
    ''' clicking it raises only the base item events and changes nothing in a dashboard. The
    ''' library's dashboard bar items are command items bound to the designer: they run its commands
    ''' and update their own enabled and checked state.
    ''' </summary>
    Public Class AddCalculatedFieldBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class BoundImageToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        ''' <summary>
        ''' In this stub, setting Control only stores the object, and the category's visibility
        ''' stays whatever the base RibbonPageCategory holds. The library's tools categories use the
        ''' designer they are attached to, and show or hide themselves as the matching dashboard
        ''' item is selected. The same holds for every other ToolsRibbonPageCategory in this file
        ''' that declares Control.
        ''' </summary>
        Public Property Control As Object
    End Class
    Public Class BubbleMapToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class CardsToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class ChangeWeightedLegendTypeBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChartLayoutPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ChartLegendPositionPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ChartRotateBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartShowLegendBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartStylePageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ChartTargetDimensionsArgumentsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartTargetDimensionsPointsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartTargetDimensionsSeriesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class ChartXAxisSettingsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChartYAxisSettingsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChoroplethMapShapeLabelsAttributeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChoroplethMapToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class ClearDataSourceFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ClearFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ColoringOptionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ComboBoxCheckedTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ComboBoxStandardTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class CommonItemDesignRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ContentArrangeInColumnsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ContentArrangeInRowsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ContentArrangementCountBarItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ContentArrangementRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ContentAutoArrangeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertDashboardItemTypeBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ConvertGeoPointMapBaseBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ConvertToBoundImageBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToBubbleMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToCardBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToChartBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToChoroplethMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToComboBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToDateFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToFilterElementsBaseBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ConvertToGaugeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToGeoPointMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToGridBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToListBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToPieBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToPieMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToPivotBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToRangeFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToScatterChartBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToTextBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToTreeViewBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ConvertToTreemapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class CrossDataSourceFilteringBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardAutomaticUpdatesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardBackstageNewButton : Inherits DevExpress.XtraBars.Ribbon.BackstageViewButtonItem
        ''' <summary>
        ''' ServiceProvider is only stored, and none of the four backstage buttons adds any click
        ''' handling, so choosing New, Open, Save or Save As does nothing here. The library's
        ''' buttons run the matching create, open or save action for the dashboard through the
        ''' services they are given.
        ''' </summary>
        Public Property ServiceProvider As IServiceProvider
    End Class
    Public Class DashboardBackstageOpenButton : Inherits DevExpress.XtraBars.Ribbon.BackstageViewButtonItem
        Public Property ServiceProvider As IServiceProvider
    End Class
    Public Class DashboardBackstageSaveAsButton : Inherits DevExpress.XtraBars.Ribbon.BackstageViewButtonItem
        Public Property ServiceProvider As IServiceProvider
    End Class
    Public Class DashboardBackstageSaveButton : Inherits DevExpress.XtraBars.Ribbon.BackstageViewButtonItem
        Public Property ServiceProvider As IServiceProvider
    End Class
    Public Class DashboardColorSchemeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardDesignRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class DashboardItemDesignRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class DashboardParametersBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardSkinDropDownButtonItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardSkinPaletteRibbonGalleryBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DashboardSkinsBarItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class DashboardTitleBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DataRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class DataSourceFilteringRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class DataSourceRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage
        Public Sub New()
            MyBase.New("Data Source")
        End Sub
    End Class
    Public Class DataSourceRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class DateFilterArrangementModeBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class DateFilterAutoHeightArrangementModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterDatePickerLocationBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class DateFilterEditDateTimePeriodsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterExactTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterFarDatePickerLocationBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterFromTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterHiddenDatePickerLocationBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterHorizontalArrangementModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterInteractivityRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class DateFilterLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class DateFilterNearDatePickerLocationBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterRangeTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterToTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DateFilterToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class DateFilterTypeBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class DateFilterVerticalArrangementModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteGroupBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteItemBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteTabContainerBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteTabPageBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DisplayItemAsTabPageBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DrillDownBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DuplicateItemBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditActualColorsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditDataSourceFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditGroupNamesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditItemNamesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditRulesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditTabPageNamesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditVisibleDataFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FileNewBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FileOpenBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FileRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Public Property ShowCaptionButtonMode As DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode
    End Class
    Public Class FileSaveBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FilterElementEnableSearchBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FilterElementItemOptionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FilterElementShowAllValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FilterElementToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class FilterElementTypeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FilteringRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GalleryChartLegendPositionItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GalleryChartSeriesTypeItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GalleryMapLegendPositionItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GalleryRangeFilterSeriesTypeItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GalleryScatterChartLegendPositionItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GalleryWeightedLegendPositionItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem : End Class
    Public Class GaugeShowCaptionsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleFullCircularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleHalfCircularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleLeftQuarterCircularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleLinearHorizontalBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleLinearVerticalBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GaugeStyleRightQuarterCircularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugeStyleThreeForthCircularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GaugesLabelsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GaugesToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class GeoPointMapClusterizationBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GeoPointMapClusterizationRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GeoPointMapToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class GridAutoFitToContentsColumnWidthModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridAutoFitToGridColumnWidthModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridBandedRowsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridColumnHeadersBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridColumnWidthModeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GridFilterRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GridFilterRowBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridHorizontalLinesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GridMergeCellsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridStyleRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GridToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class GridUpdateTotalsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridVerticalLinesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GridWordWrapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GroupIgnoreMasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GroupMasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GroupOperationRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class GroupToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class HistoryRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Public Property ShowCaptionButtonMode As DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode
    End Class
    Public Class HomeRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage
        Public Sub New()
            MyBase.New("Home")
        End Sub
    End Class
    Public Class IgnoreMasterFiltersBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentBottomCenterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentBottomLeftBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentBottomRightBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentCenterCenterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentCenterLeftBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentCenterRightBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ImageAlignmentTopCenterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentTopLeftBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageAlignmentTopRightBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageImportBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageLoadBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageOpenRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ImageSizeModeClipBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageSizeModeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ImageSizeModeSqueezeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageSizeModeStretchBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageSizeModeZoomBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ImageToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class IndicatorsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class IndicatorsSettingsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertBoundImageBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertBubbleMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertCardsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertChartBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertChoroplethMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertComboBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertDateFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertFilterElementSubItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class InsertGaugesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertGeoPointMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertGeoPointMapBarSubItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class InsertGridBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertGroupBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertImageBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertImagesBarSubItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class InsertListBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertPieMapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertPiesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertPivotBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertRangeFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class InsertScatterChartBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTabContainerBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTextBoxBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTreeViewBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTreemapBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InteractivitySettingsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ItemOperationRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class LayoutOptionsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ListBoxCheckedTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ListBoxRadioTypeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ManualGridColumnWidthModeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapAfricaBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapAsiaBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapCanadaBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapDefaultShapefileBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class MapEuropeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapFullExtentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapImportBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapLegendPositionPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MapLoadBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapLockNavigationBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapNavigationPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MapNorthAmericaBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapShapeLabelsAttributePageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MapShapeTitleAttributeBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapShapefileRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MapShowLegendBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapSouthAmericaBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapUSABarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MapWorldCountriesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MasterFilterRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MultipleValuesMasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelPositionBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PieLabelPositionInsideBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelPositionOutsideBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsArgumentAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsArgumentValueAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PieLabelsDataLabelsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsValueAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsDataLabelsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PieLabelsTooltipsArgumentAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsArgumentValueAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsValueAndPercentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieLabelsTooltipsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieMapIsWeightedBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieMapOptionsPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PieMapToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class PieShowCaptionsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieStyleDonutBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieStylePieBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieStyleRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PieTargetDimensionsArgumentsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieTargetDimensionsPointsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieTargetDimensionsSeriesBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PieTooltipsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PiesToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class PivotAutoExpandColumnBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotAutoExpandRowBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotColumnTotalsPositionBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotColumnTotalsPositionFarBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotColumnTotalsPositionNearBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotInitialStateBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotInitialStateRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PivotLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PivotLayoutTypeBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotLayoutTypeCompactBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotLayoutTypeTabularBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotResetLayoutOptionsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotRowTotalsPositionBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotRowTotalsPositionBottomBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotRowTotalsPositionTopBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotShowColumnGrandTotalsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotShowColumnTotalsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotShowGrandTotalsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotShowRowGrandTotalsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotShowRowTotalsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotShowTotalsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class PivotValuesPositionBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class PivotValuesPositionColumnsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PivotValuesPositionRowsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class QuickAccessHistoryRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Public Property ShowCaptionButtonMode As DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode
    End Class
    Public Class QuickAccessRedoBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class QuickAccessUndoBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RangeFilterEditDateTimePeriodsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RangeFilterInteractivityRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class RangeFilterSeriesTypeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class RangeFilterToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class RedoBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RemoveDataItemsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ReorderTabsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ScatterChartLayoutPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ScatterChartLegendPositionPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ScatterChartPointLabelOptionsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ScatterChartPointLabelPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ScatterChartRotateBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ScatterChartShowLegendBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ScatterChartToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class ScatterChartXAxisSettingsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ScatterChartYAxisSettingsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetCurrencyCultureBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowGroupCaptionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowItemCaptionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowTabPageCaptionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TabContainerOperationRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TabContainerReorderTabsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TabContainerToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class TabPageIgnoreMasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TabPageLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TabPageMasterFilterBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TabPageOperationRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TabPageToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class TargetDimensionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TextBoxEditTextBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TextBoxEditingRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TextBoxEditorRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class TextBoxInsertFieldBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TextBoxToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class TransposeItemBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreeViewAutoExpandBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreeViewLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TreeViewOptionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TreemapBottomLeftToTopRightLayoutDirectionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapBottomRightToTopLeftLayoutDirectionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupLabelsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupLabelsArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupLabelsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class TreemapGroupLabelsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupLabelsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TreemapGroupLabelsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupTooltipsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupTooltipsArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupTooltipsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class TreemapGroupTooltipsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapGroupTooltipsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapLayoutDirectionBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class TreemapLayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TreemapSliceAndDiceLayoutAlgorithmBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapSquarifiedLayoutAlgorithmBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapStripedLayoutAlgorithmBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileLabelsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileLabelsArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileLabelsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class TreemapTileLabelsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileLabelsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TreemapTileLabelsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileTooltipsArgumentAndValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileTooltipsArgumentBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileTooltipsBarItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class TreemapTileTooltipsNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTileTooltipsValueBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapToolsRibbonPageCategory : Inherits DevExpress.XtraBars.Ribbon.RibbonPageCategory
        Public Property Control As Object
    End Class
    Public Class TreemapTopLeftToBottomRightLayoutDirectionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class TreemapTopRightToBottomLeftLayoutDirectionBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class UndoBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class UpdateDataBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class UseGlobalColorsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class UseLocalColorsBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class WeightedLegendLinearBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class WeightedLegendNestedBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class WeightedLegendNoneBarItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class WeightedLegendPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    ''' <summary>
    ''' The controller keeps the BarItems list and the Control reference but does nothing with
    ''' either. Its constructors add it to a container and nothing more, and BeginInit and EndInit
    ''' are empty. The library's controller ties its items to the designer's commands, so there the
    ''' items execute and refresh their state. Here none of them is ever linked to a designer.
    ''' </summary>
    Public Class DashboardBarController
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub New()
        End Sub
        Public Sub New(container As System.ComponentModel.IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property BarItems As New List(Of DevExpress.XtraBars.BarItem)
        Public Property Control As DashboardDesigner
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class TextBoxEditorBarController
        Inherits DashboardBarController
        Public Sub New()
        End Sub
        Public Sub New(container As System.ComponentModel.IContainer)
            MyBase.New(container)
        End Sub
        ''' <summary>
        ''' Designer is only stored, like Control in the base class. It links no text-editing items
        ''' to a designer, unlike the library's text box editor controller.
        ''' </summary>
        Public Property Designer As DashboardDesigner
    End Class

    ''' <summary>
    ''' This control is an empty UserControl in the stub. Appearance and ServiceProvider are held
    ''' but never read, so it lists no recent dashboards and opens nothing, unlike the library's
    ''' recent-dashboards panel.
    ''' </summary>
    Public Class RecentDashboardsControl
        Inherits UserControl
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        Public Property ServiceProvider As IServiceProvider
    End Class

    Public Class DashboardBackstageRecentTab
        Inherits DevExpress.XtraBars.Ribbon.BackstageViewTabItem
        Public Property RecentDashboardsControl As RecentDashboardsControl
    End Class
    ''' <summary>
    ''' The gallery groups and items here are plain GalleryItemGroup and GalleryItem types with no
    ''' content. Selecting one applies no series type or legend position to a dashboard item,
    ''' whereas the library's gallery items apply their preset when chosen.
    ''' </summary>
    Public Class ChartAreaSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartBarSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartBubbleSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartCandleStickSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartFinancialSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartFullStackedAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartFullStackedBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartFullStackedLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartFullStackedSplineAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartHighLowCloseSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartInsideHorizontalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartInsideVerticalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartLegendInsideBottomCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideBottomCenterVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideBottomLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideBottomLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideBottomRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideBottomRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopCenterVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendInsideTopRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideBottomCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideBottomLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideBottomLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideBottomRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideBottomRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideTopCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideTopLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideTopLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideTopRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLegendOutsideTopRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartOutsideHorizontalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartOutsideVerticalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartPointLineSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartPointSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartRangeAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartRangeSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class ChartSideBySideRangeBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartSplineAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartSplineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStackedAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStackedBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStackedLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStackedSplineAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStepAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStepLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartStockSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class ChartWeightedSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapHorizontalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class MapLegendBottomCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendBottomCenterVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendBottomLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendBottomLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendBottomRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendBottomRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopCenterHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopCenterVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopLeftHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopLeftVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopRightHorizontalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapLegendTopRightVerticalGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapVerticalLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class MapWeightedLegendBottomCenterGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapWeightedLegendBottomLeftGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapWeightedLegendBottomRightGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapWeightedLegendGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class MapWeightedLegendTopCenterGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapWeightedLegendTopLeftGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class MapWeightedLegendTopRightGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeAreaSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class RangeAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeBarSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class RangeBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeFullStackedAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeFullStackedBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeFullStackedLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangePointLineSeriesGalleryGroup : Inherits DevExpress.XtraBars.Ribbon.GalleryItemGroup : End Class
    Public Class RangeStackedAreaSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeStackedBarSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
    Public Class RangeStackedLineSeriesGalleryItem : Inherits DevExpress.XtraBars.Ribbon.GalleryItem : End Class
End Namespace
