Namespace VDM
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ToggleParagraphAlignmentDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentDistributeItem
    Friend WithEvents ToggleParagraphAlignmentThaiDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentThaiDistributeItem
    Friend WithEvents SetFloatingObjectInlineTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectInlineTextWrapTypeItem
    Friend WithEvents DashboardSkinsBarItem3 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem2 As DevExpress.DashboardWin.Bars.DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem2 As DevExpress.DashboardWin.Bars.DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents DateFilterTypeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterTypeBarItem
    Friend WithEvents DateFilterExactTypeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterExactTypeBarItem
    Friend WithEvents DateFilterFromTypeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterFromTypeBarItem
    Friend WithEvents DateFilterToTypeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterToTypeBarItem
    Friend WithEvents DateFilterRangeTypeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterRangeTypeBarItem
    Friend WithEvents DateFilterArrangementModeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterArrangementModeBarItem
    Friend WithEvents DateFilterAutoHeightArrangementModeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterAutoHeightArrangementModeBarItem
    Friend WithEvents DateFilterHorizontalArrangementModeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterHorizontalArrangementModeBarItem
    Friend WithEvents DateFilterVerticalArrangementModeBarItem1 As DevExpress.DashboardWin.Bars.DateFilterVerticalArrangementModeBarItem
    Friend WithEvents DateFilterDatePickerLocationBarItem1 As DevExpress.DashboardWin.Bars.DateFilterDatePickerLocationBarItem
    Friend WithEvents DateFilterFarDatePickerLocationBarItem1 As DevExpress.DashboardWin.Bars.DateFilterFarDatePickerLocationBarItem
    Friend WithEvents DateFilterNearDatePickerLocationBarItem1 As DevExpress.DashboardWin.Bars.DateFilterNearDatePickerLocationBarItem
    Friend WithEvents DateFilterHiddenDatePickerLocationBarItem1 As DevExpress.DashboardWin.Bars.DateFilterHiddenDatePickerLocationBarItem
    Friend WithEvents DateFilterEditDateTimePeriodsBarItem1 As DevExpress.DashboardWin.Bars.DateFilterEditDateTimePeriodsBarItem
    Friend WithEvents DateFilterToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.DateFilterToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage19 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents InteractivitySettingsRibbonPageGroup17 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage21 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents DateFilterLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DateFilterLayoutRibbonPageGroup
    Friend WithEvents DateFilterInteractivityRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DateFilterInteractivityRibbonPageGroup
    Friend WithEvents LayoutOptionsBarItem1 As DevExpress.DashboardWin.Bars.LayoutOptionsBarItem
    Friend WithEvents DashboardSkinsBarItem4 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem3 As DevExpress.DashboardWin.Bars.DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem3 As DevExpress.DashboardWin.Bars.DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents EditVisibleDataFilterBarItem1 As DevExpress.DashboardWin.Bars.EditVisibleDataFilterBarItem
    Friend WithEvents DashboardSkinsBarItem5 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem4 As DevExpress.DashboardWin.Bars.DashboardSkinDropDownButtonItem
    Friend WithEvents GridFilterRowBarItem1 As DevExpress.DashboardWin.Bars.GridFilterRowBarItem
    Friend WithEvents GridUpdateTotalsBarItem1 As DevExpress.DashboardWin.Bars.GridUpdateTotalsBarItem
    Friend WithEvents WatermarkItem1 As DevExpress.XtraRichEdit.UI.WatermarkItem
    Friend WithEvents DeleteWatermarkItem1 As DevExpress.XtraRichEdit.UI.DeleteWatermarkItem
    Friend WithEvents GridFilterRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GridFilterRibbonPageGroup
    Friend WithEvents CommonItemDesignRibbonPageGroup20 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents InsertFilterElementSubItem1 As DevExpress.DashboardWin.Bars.InsertFilterElementSubItem
    Friend WithEvents InsertComboBoxBarItem1 As DevExpress.DashboardWin.Bars.InsertComboBoxBarItem
    Friend WithEvents InsertListBoxBarItem1 As DevExpress.DashboardWin.Bars.InsertListBoxBarItem
    Friend WithEvents InsertTreeViewBarItem1 As DevExpress.DashboardWin.Bars.InsertTreeViewBarItem
    Friend WithEvents InsertDateFilterBarItem1 As DevExpress.DashboardWin.Bars.InsertDateFilterBarItem
    Friend WithEvents ConvertDashboardItemTypeBarItem1 As DevExpress.DashboardWin.Bars.ConvertDashboardItemTypeBarItem
    Friend WithEvents ConvertToPivotBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPivotBarItem
    Friend WithEvents ConvertToGridBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGridBarItem
    Friend WithEvents ConvertToChartBarItem1 As DevExpress.DashboardWin.Bars.ConvertToChartBarItem
    Friend WithEvents ConvertToScatterChartBarItem1 As DevExpress.DashboardWin.Bars.ConvertToScatterChartBarItem
    Friend WithEvents ConvertToPieBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPieBarItem
    Friend WithEvents ConvertToGaugeBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGaugeBarItem
    Friend WithEvents ConvertToCardBarItem1 As DevExpress.DashboardWin.Bars.ConvertToCardBarItem
    Friend WithEvents ConvertToTreemapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTreemapBarItem
    Friend WithEvents ConvertToChoroplethMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToChoroplethMapBarItem
    Friend WithEvents ConvertGeoPointMapBaseBarItem1 As DevExpress.DashboardWin.Bars.ConvertGeoPointMapBaseBarItem
    Friend WithEvents ConvertToGeoPointMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGeoPointMapBarItem
    Friend WithEvents ConvertToBubbleMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToBubbleMapBarItem
    Friend WithEvents ConvertToPieMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPieMapBarItem
    Friend WithEvents ConvertToRangeFilterBarItem1 As DevExpress.DashboardWin.Bars.ConvertToRangeFilterBarItem
End Class
End Namespace
