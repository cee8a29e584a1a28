Imports DevExpress.DashboardWin.Bars

Partial Class Visualize
Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ConvertToGridBarItem2 As ConvertToGridBarItem
    Friend WithEvents ConvertToChartBarItem2 As ConvertToChartBarItem
    Friend WithEvents ConvertToScatterChartBarItem2 As ConvertToScatterChartBarItem
    Friend WithEvents ConvertToPieBarItem2 As ConvertToPieBarItem
    Friend WithEvents ConvertToGaugeBarItem2 As ConvertToGaugeBarItem
    Friend WithEvents ConvertToCardBarItem2 As ConvertToCardBarItem
    Friend WithEvents ConvertToChoroplethMapBarItem2 As ConvertToChoroplethMapBarItem
    Friend WithEvents ConvertGeoPointMapBaseBarItem2 As ConvertGeoPointMapBaseBarItem
    Friend WithEvents ConvertToGeoPointMapBarItem2 As ConvertToGeoPointMapBarItem
    Friend WithEvents ConvertToBubbleMapBarItem2 As ConvertToBubbleMapBarItem
    Friend WithEvents ConvertToPieMapBarItem2 As ConvertToPieMapBarItem
    Friend WithEvents ConvertToRangeFilterBarItem2 As ConvertToRangeFilterBarItem
    Friend WithEvents ConvertToFilterElementsBaseBarItem2 As ConvertToFilterElementsBaseBarItem
    Friend WithEvents ConvertToComboBoxBarItem2 As ConvertToComboBoxBarItem
    Friend WithEvents ConvertToListBoxBarItem2 As ConvertToListBoxBarItem
    Friend WithEvents ConvertToTreeViewBarItem2 As ConvertToTreeViewBarItem
    Friend WithEvents ConvertToBoundImageBarItem2 As ConvertToBoundImageBarItem
    Friend WithEvents ConvertToTextBoxBarItem2 As ConvertToTextBoxBarItem
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents PivotInitialStateBarItem1 As PivotInitialStateBarItem
    Friend WithEvents PivotAutoExpandColumnBarItem1 As PivotAutoExpandColumnBarItem
    Friend WithEvents PivotAutoExpandRowBarItem1 As PivotAutoExpandRowBarItem
    Friend WithEvents PieLabelPositionBarItem1 As PieLabelPositionBarItem
    Friend WithEvents PieLabelPositionOutsideBarItem1 As PieLabelPositionOutsideBarItem
    Friend WithEvents PieLabelPositionInsideBarItem1 As PieLabelPositionInsideBarItem
    Friend WithEvents FilterElementEnableSearchBarItem1 As FilterElementEnableSearchBarItem
    Friend WithEvents PivotInitialStateRibbonPageGroup1 As PivotInitialStateRibbonPageGroup
    Friend WithEvents TreeViewOptionsRibbonPageGroup1 As TreeViewOptionsRibbonPageGroup
    Friend WithEvents DataSourceFilteringRibbonPageGroup1 As DataSourceFilteringRibbonPageGroup
    Friend WithEvents InsertTabContainerBarItem1 As InsertTabContainerBarItem
    Friend WithEvents DeleteTabContainerBarItem1 As DeleteTabContainerBarItem
    Friend WithEvents DeleteTabPageBarItem1 As DeleteTabPageBarItem
    Friend WithEvents DashboardSkinsBarItem2 As DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem1 As DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem1 As DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents ShowGroupCaptionBarItem1 As ShowGroupCaptionBarItem
    Friend WithEvents EditGroupNamesBarItem1 As EditGroupNamesBarItem
    Friend WithEvents TabPageMasterFilterBarItem1 As TabPageMasterFilterBarItem
    Friend WithEvents TabPageIgnoreMasterFilterBarItem1 As TabPageIgnoreMasterFilterBarItem
    Friend WithEvents ShowTabPageCaptionBarItem1 As ShowTabPageCaptionBarItem
    Friend WithEvents EditTabPageNamesBarItem1 As EditTabPageNamesBarItem
    Friend WithEvents DisplayItemAsTabPageBarItem1 As DisplayItemAsTabPageBarItem
    Friend WithEvents ReorderTabsBarItem1 As ReorderTabsBarItem
    Friend WithEvents TabPageToolsRibbonPageCategory1 As TabPageToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage18 As DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup13 As MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage19 As DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup19 As CommonItemDesignRibbonPageGroup
    Friend WithEvents TabPageLayoutRibbonPageGroup1 As TabPageLayoutRibbonPageGroup
    Friend WithEvents TabContainerToolsRibbonPageCategory1 As TabContainerToolsRibbonPageCategory
    Friend WithEvents DashboardItemDesignRibbonPage20 As DashboardItemDesignRibbonPage
    Friend WithEvents TabContainerReorderTabsRibbonPageGroup1 As TabContainerReorderTabsRibbonPageGroup
    Friend WithEvents TabContainerOperationRibbonPageGroup1 As TabContainerOperationRibbonPageGroup
    Friend WithEvents TabPageOperationRibbonPageGroup1 As TabPageOperationRibbonPageGroup
    Friend WithEvents RtlToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleBulletedListItem
    Friend WithEvents RtlToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleNumberingListItem
    Friend WithEvents RtlToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleMultiLevelListItem
    Friend WithEvents RtlDecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlDecreaseIndentItem
    Friend WithEvents RtlIncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlIncreaseIndentItem
End Class
