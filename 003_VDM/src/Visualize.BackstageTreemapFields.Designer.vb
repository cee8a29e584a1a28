Imports DevExpress.DashboardWin.Bars
Imports DevExpress.XtraEditors

Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents DataSourceRibbonPageGroup1 As DataSourceRibbonPageGroup
    Friend WithEvents DashboardPopupMenu1 As DevExpress.DashboardWin.DashboardPopupMenu
    Friend WithEvents DashboardBarController1 As DashboardBarController
    Friend WithEvents TextBoxEditorBarController1 As TextBoxEditorBarController
    Friend WithEvents FileSaveBarItem1 As FileSaveBarItem
    Friend WithEvents FileOpenBarItem1 As FileOpenBarItem
    Friend WithEvents FileNewBarItem1 As FileNewBarItem
    Friend WithEvents DashboardBackstageRecentTab1 As DevExpress.DashboardWin.Bars.DashboardBackstageRecentTab
    Friend WithEvents RecentDashboardsControl1 As DevExpress.DashboardWin.Bars.RecentDashboardsControl
    Friend WithEvents BackstageViewClientControl1 As DevExpress.XtraBars.Ribbon.BackstageViewClientControl
    Friend WithEvents DashboardBackstageSaveAsButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveAsButton
    Friend WithEvents DashboardBackstageSaveButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveButton
    Friend WithEvents DashboardBackstageOpenButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageOpenButton
    Friend WithEvents DashboardBackstageNewButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageNewButton
    Friend WithEvents btnSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InsertTreemapBarItem1 As InsertTreemapBarItem
    Friend WithEvents TreemapSliceAndDiceLayoutAlgorithmBarItem1 As TreemapSliceAndDiceLayoutAlgorithmBarItem
    Friend WithEvents TreemapSquarifiedLayoutAlgorithmBarItem1 As TreemapSquarifiedLayoutAlgorithmBarItem
    Friend WithEvents TreemapStripedLayoutAlgorithmBarItem1 As TreemapStripedLayoutAlgorithmBarItem
    Friend WithEvents TreemapLayoutDirectionBarItem1 As TreemapLayoutDirectionBarItem
    Friend WithEvents TreemapBottomLeftToTopRightLayoutDirectionBarItem1 As TreemapBottomLeftToTopRightLayoutDirectionBarItem
    Friend WithEvents TreemapBottomRightToTopLeftLayoutDirectionBarItem1 As TreemapBottomRightToTopLeftLayoutDirectionBarItem
    Friend WithEvents TreemapTopLeftToBottomRightLayoutDirectionBarItem1 As TreemapTopLeftToBottomRightLayoutDirectionBarItem
    Friend WithEvents TreemapTopRightToBottomLeftLayoutDirectionBarItem1 As TreemapTopRightToBottomLeftLayoutDirectionBarItem
    Friend WithEvents TreemapTileLabelsBarItem1 As TreemapTileLabelsBarItem
    Friend WithEvents TreemapTileLabelsNoneBarItem1 As TreemapTileLabelsNoneBarItem
    Friend WithEvents TreemapTileLabelsArgumentBarItem1 As TreemapTileLabelsArgumentBarItem
    Friend WithEvents TreemapTileLabelsValueBarItem1 As TreemapTileLabelsValueBarItem
    Friend WithEvents TreemapTileLabelsArgumentAndValueBarItem1 As TreemapTileLabelsArgumentAndValueBarItem
    Friend WithEvents TreemapTileTooltipsBarItem1 As TreemapTileTooltipsBarItem
    Friend WithEvents TreemapTileTooltipsNoneBarItem1 As TreemapTileTooltipsNoneBarItem
    Friend WithEvents TreemapTileTooltipsArgumentBarItem1 As TreemapTileTooltipsArgumentBarItem
    Friend WithEvents TreemapTileTooltipsValueBarItem1 As TreemapTileTooltipsValueBarItem
    Friend WithEvents TreemapTileTooltipsArgumentAndValueBarItem1 As TreemapTileTooltipsArgumentAndValueBarItem
    Friend WithEvents TreemapGroupLabelsBarItem1 As TreemapGroupLabelsBarItem
    Friend WithEvents TreemapGroupLabelsNoneBarItem1 As TreemapGroupLabelsNoneBarItem
    Friend WithEvents TreemapGroupLabelsArgumentBarItem1 As TreemapGroupLabelsArgumentBarItem
    Friend WithEvents TreemapGroupLabelsValueBarItem1 As TreemapGroupLabelsValueBarItem
    Friend WithEvents TreemapGroupLabelsArgumentAndValueBarItem1 As TreemapGroupLabelsArgumentAndValueBarItem
    Friend WithEvents TreemapGroupTooltipsBarItem1 As TreemapGroupTooltipsBarItem
    Friend WithEvents TreemapGroupTooltipsNoneBarItem1 As TreemapGroupTooltipsNoneBarItem
    Friend WithEvents TreemapGroupTooltipsArgumentBarItem1 As TreemapGroupTooltipsArgumentBarItem
    Friend WithEvents TreemapGroupTooltipsValueBarItem1 As TreemapGroupTooltipsValueBarItem
    Friend WithEvents TreemapGroupTooltipsArgumentAndValueBarItem1 As TreemapGroupTooltipsArgumentAndValueBarItem
    Friend WithEvents TreemapToolsRibbonPageCategory1 As TreemapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage17 As DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup16 As FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup12 As MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup16 As InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage18 As DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup18 As CommonItemDesignRibbonPageGroup
    Friend WithEvents TreemapLayoutRibbonPageGroup1 As TreemapLayoutRibbonPageGroup
    Friend WithEvents TreemapTileLabelsRibbonPageGroup1 As TreemapTileLabelsRibbonPageGroup
    Friend WithEvents TreemapGroupLabelsRibbonPageGroup1 As TreemapGroupLabelsRibbonPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup6 As ColoringOptionsRibbonPageGroup
    Friend WithEvents ConvertToPivotBarItem2 As ConvertToPivotBarItem
End Class
