Option Strict Off
Option Explicit On

Namespace VDM
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ConvertGeoPointMapBaseBarItem2 As DevExpress.DashboardWin.Bars.ConvertGeoPointMapBaseBarItem
    Friend WithEvents ConvertToGeoPointMapBarItem2 As DevExpress.DashboardWin.Bars.ConvertToGeoPointMapBarItem
    Friend WithEvents ConvertToBubbleMapBarItem2 As DevExpress.DashboardWin.Bars.ConvertToBubbleMapBarItem
    Friend WithEvents ConvertToPieMapBarItem2 As DevExpress.DashboardWin.Bars.ConvertToPieMapBarItem
    Friend WithEvents ConvertToRangeFilterBarItem2 As DevExpress.DashboardWin.Bars.ConvertToRangeFilterBarItem
    Friend WithEvents ConvertToFilterElementsBaseBarItem2 As DevExpress.DashboardWin.Bars.ConvertToFilterElementsBaseBarItem
    Friend WithEvents ConvertToComboBoxBarItem2 As DevExpress.DashboardWin.Bars.ConvertToComboBoxBarItem
    Friend WithEvents ConvertToListBoxBarItem2 As DevExpress.DashboardWin.Bars.ConvertToListBoxBarItem
    Friend WithEvents ConvertToTreeViewBarItem2 As DevExpress.DashboardWin.Bars.ConvertToTreeViewBarItem
    Friend WithEvents ConvertToBoundImageBarItem2 As DevExpress.DashboardWin.Bars.ConvertToBoundImageBarItem
    Friend WithEvents ConvertToTextBoxBarItem2 As DevExpress.DashboardWin.Bars.ConvertToTextBoxBarItem
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents PivotInitialStateBarItem1 As DevExpress.DashboardWin.Bars.PivotInitialStateBarItem
    Friend WithEvents PivotAutoExpandColumnBarItem1 As DevExpress.DashboardWin.Bars.PivotAutoExpandColumnBarItem
    Friend WithEvents PivotAutoExpandRowBarItem1 As DevExpress.DashboardWin.Bars.PivotAutoExpandRowBarItem
    Friend WithEvents PieLabelPositionBarItem1 As DevExpress.DashboardWin.Bars.PieLabelPositionBarItem
    Friend WithEvents PieLabelPositionOutsideBarItem1 As DevExpress.DashboardWin.Bars.PieLabelPositionOutsideBarItem
    Friend WithEvents PieLabelPositionInsideBarItem1 As DevExpress.DashboardWin.Bars.PieLabelPositionInsideBarItem
    Friend WithEvents FilterElementEnableSearchBarItem1 As DevExpress.DashboardWin.Bars.FilterElementEnableSearchBarItem
    Friend WithEvents PivotInitialStateRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PivotInitialStateRibbonPageGroup
    Friend WithEvents TreeViewOptionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreeViewOptionsRibbonPageGroup
    Friend WithEvents DataSourceFilteringRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DataSourceFilteringRibbonPageGroup
    Friend WithEvents InsertTabContainerBarItem1 As DevExpress.DashboardWin.Bars.InsertTabContainerBarItem
    Friend WithEvents DeleteTabContainerBarItem1 As DevExpress.DashboardWin.Bars.DeleteTabContainerBarItem
    Friend WithEvents DeleteTabPageBarItem1 As DevExpress.DashboardWin.Bars.DeleteTabPageBarItem
    Friend WithEvents DashboardSkinsBarItem2 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem1 As DevExpress.DashboardWin.Bars.DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem1 As DevExpress.DashboardWin.Bars.DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents ShowGroupCaptionBarItem1 As DevExpress.DashboardWin.Bars.ShowGroupCaptionBarItem
    Friend WithEvents EditGroupNamesBarItem1 As DevExpress.DashboardWin.Bars.EditGroupNamesBarItem
    Friend WithEvents TabPageMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.TabPageMasterFilterBarItem
    Friend WithEvents TabPageIgnoreMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.TabPageIgnoreMasterFilterBarItem
    Friend WithEvents ShowTabPageCaptionBarItem1 As DevExpress.DashboardWin.Bars.ShowTabPageCaptionBarItem
    Friend WithEvents EditTabPageNamesBarItem1 As DevExpress.DashboardWin.Bars.EditTabPageNamesBarItem
    Friend WithEvents DisplayItemAsTabPageBarItem1 As DevExpress.DashboardWin.Bars.DisplayItemAsTabPageBarItem
    Friend WithEvents ReorderTabsBarItem1 As DevExpress.DashboardWin.Bars.ReorderTabsBarItem
    Friend WithEvents TabPageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TabPageToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage18 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup13 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage19 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup19 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents TabPageLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabPageLayoutRibbonPageGroup
    Friend WithEvents TabContainerToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TabContainerToolsRibbonPageCategory
    Friend WithEvents DashboardItemDesignRibbonPage20 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents TabContainerReorderTabsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabContainerReorderTabsRibbonPageGroup
    Friend WithEvents TabContainerOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabContainerOperationRibbonPageGroup
    Friend WithEvents TabPageOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabPageOperationRibbonPageGroup
    Friend WithEvents RtlToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleBulletedListItem
    Friend WithEvents RtlToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleNumberingListItem
    Friend WithEvents RtlToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleMultiLevelListItem
    Friend WithEvents RtlDecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlDecreaseIndentItem
    Friend WithEvents RtlIncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlIncreaseIndentItem
    Friend WithEvents ToggleParagraphLeftToRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphLeftToRightItem
    Friend WithEvents ToggleParagraphRightToLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphRightToLeftItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyGroupItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyGroupItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyItem
    Friend WithEvents ToggleParagraphAlignmentJustifyLowItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyLowItem
    Friend WithEvents ToggleParagraphAlignmentJustifyMediumItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyMediumItem
    Friend WithEvents ToggleParagraphAlignmentJustifyHighItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyHighItem
End Class
End Namespace
