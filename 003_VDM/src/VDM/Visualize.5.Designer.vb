Namespace VDM
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents FileNewBarItem1 As DevExpress.DashboardWin.Bars.FileNewBarItem
    Friend WithEvents DashboardBackstageRecentTab1 As DevExpress.DashboardWin.Bars.DashboardBackstageRecentTab
    Friend WithEvents RecentDashboardsControl1 As DevExpress.DashboardWin.Bars.RecentDashboardsControl
    Friend WithEvents BackstageViewClientControl1 As DevExpress.XtraBars.Ribbon.BackstageViewClientControl
    Friend WithEvents DashboardBackstageSaveAsButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveAsButton
    Friend WithEvents DashboardBackstageSaveButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveButton
    Friend WithEvents DashboardBackstageOpenButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageOpenButton
    Friend WithEvents DashboardBackstageNewButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageNewButton
    Friend WithEvents btnSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InsertTreemapBarItem1 As DevExpress.DashboardWin.Bars.InsertTreemapBarItem
    Friend WithEvents TreemapSliceAndDiceLayoutAlgorithmBarItem1 As DevExpress.DashboardWin.Bars.TreemapSliceAndDiceLayoutAlgorithmBarItem
    Friend WithEvents TreemapSquarifiedLayoutAlgorithmBarItem1 As DevExpress.DashboardWin.Bars.TreemapSquarifiedLayoutAlgorithmBarItem
    Friend WithEvents TreemapStripedLayoutAlgorithmBarItem1 As DevExpress.DashboardWin.Bars.TreemapStripedLayoutAlgorithmBarItem
    Friend WithEvents TreemapLayoutDirectionBarItem1 As DevExpress.DashboardWin.Bars.TreemapLayoutDirectionBarItem
    Friend WithEvents TreemapBottomLeftToTopRightLayoutDirectionBarItem1 As DevExpress.DashboardWin.Bars.TreemapBottomLeftToTopRightLayoutDirectionBarItem
    Friend WithEvents TreemapBottomRightToTopLeftLayoutDirectionBarItem1 As DevExpress.DashboardWin.Bars.TreemapBottomRightToTopLeftLayoutDirectionBarItem
    Friend WithEvents TreemapTopLeftToBottomRightLayoutDirectionBarItem1 As DevExpress.DashboardWin.Bars.TreemapTopLeftToBottomRightLayoutDirectionBarItem
    Friend WithEvents TreemapTopRightToBottomLeftLayoutDirectionBarItem1 As DevExpress.DashboardWin.Bars.TreemapTopRightToBottomLeftLayoutDirectionBarItem
    Friend WithEvents TreemapTileLabelsBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsBarItem
    Friend WithEvents TreemapTileLabelsNoneBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsNoneBarItem
    Friend WithEvents TreemapTileLabelsArgumentBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsArgumentBarItem
    Friend WithEvents TreemapTileLabelsValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsValueBarItem
    Friend WithEvents TreemapTileLabelsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsArgumentAndValueBarItem
    Friend WithEvents TreemapTileTooltipsBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileTooltipsBarItem
    Friend WithEvents TreemapTileTooltipsNoneBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileTooltipsNoneBarItem
    Friend WithEvents TreemapTileTooltipsArgumentBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileTooltipsArgumentBarItem
    Friend WithEvents TreemapTileTooltipsValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileTooltipsValueBarItem
    Friend WithEvents TreemapTileTooltipsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapTileTooltipsArgumentAndValueBarItem
    Friend WithEvents TreemapGroupLabelsBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsBarItem
    Friend WithEvents TreemapGroupLabelsNoneBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsNoneBarItem
    Friend WithEvents TreemapGroupLabelsArgumentBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsArgumentBarItem
    Friend WithEvents TreemapGroupLabelsValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsValueBarItem
    Friend WithEvents TreemapGroupLabelsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsArgumentAndValueBarItem
    Friend WithEvents TreemapGroupTooltipsBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupTooltipsBarItem
    Friend WithEvents TreemapGroupTooltipsNoneBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupTooltipsNoneBarItem
    Friend WithEvents TreemapGroupTooltipsArgumentBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupTooltipsArgumentBarItem
    Friend WithEvents TreemapGroupTooltipsValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupTooltipsValueBarItem
    Friend WithEvents TreemapGroupTooltipsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.TreemapGroupTooltipsArgumentAndValueBarItem
    Friend WithEvents TreemapToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TreemapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage17 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup16 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup12 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup16 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage18 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup18 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents TreemapLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreemapLayoutRibbonPageGroup
    Friend WithEvents TreemapTileLabelsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreemapTileLabelsRibbonPageGroup
    Friend WithEvents TreemapGroupLabelsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsRibbonPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup6 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    Friend WithEvents ConvertToPivotBarItem2 As DevExpress.DashboardWin.Bars.ConvertToPivotBarItem
    Friend WithEvents ConvertToGridBarItem2 As DevExpress.DashboardWin.Bars.ConvertToGridBarItem
    Friend WithEvents ConvertToChartBarItem2 As DevExpress.DashboardWin.Bars.ConvertToChartBarItem
    Friend WithEvents ConvertToScatterChartBarItem2 As DevExpress.DashboardWin.Bars.ConvertToScatterChartBarItem
    Friend WithEvents ConvertToPieBarItem2 As DevExpress.DashboardWin.Bars.ConvertToPieBarItem
    Friend WithEvents ConvertToGaugeBarItem2 As DevExpress.DashboardWin.Bars.ConvertToGaugeBarItem
    Friend WithEvents ConvertToCardBarItem2 As DevExpress.DashboardWin.Bars.ConvertToCardBarItem
    Friend WithEvents ConvertToChoroplethMapBarItem2 As DevExpress.DashboardWin.Bars.ConvertToChoroplethMapBarItem

End Class
End Namespace
