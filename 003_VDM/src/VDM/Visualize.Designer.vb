Namespace VDM
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents DashboardDesigner1 As DevExpress.DashboardWin.DashboardDesigner
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents DashboardBarAndDockingController1 As DevExpress.DashboardWin.Native.DashboardBarAndDockingController
    Friend WithEvents QuickAccessUndoBarItem1 As DevExpress.DashboardWin.Bars.QuickAccessUndoBarItem
    Friend WithEvents QuickAccessRedoBarItem1 As DevExpress.DashboardWin.Bars.QuickAccessRedoBarItem
    Friend WithEvents UndoBarItem1 As DevExpress.DashboardWin.Bars.UndoBarItem
    Friend WithEvents RedoBarItem1 As DevExpress.DashboardWin.Bars.RedoBarItem
    Friend WithEvents EditDataSourceFilterBarItem1 As DevExpress.DashboardWin.Bars.EditDataSourceFilterBarItem
    Friend WithEvents ClearDataSourceFilterBarItem1 As DevExpress.DashboardWin.Bars.ClearDataSourceFilterBarItem
    Friend WithEvents InsertPivotBarItem1 As DevExpress.DashboardWin.Bars.InsertPivotBarItem
    Friend WithEvents InsertGridBarItem1 As DevExpress.DashboardWin.Bars.InsertGridBarItem
    Friend WithEvents InsertChartBarItem1 As DevExpress.DashboardWin.Bars.InsertChartBarItem
    Friend WithEvents InsertScatterChartBarItem1 As DevExpress.DashboardWin.Bars.InsertScatterChartBarItem
    Friend WithEvents InsertPiesBarItem1 As DevExpress.DashboardWin.Bars.InsertPiesBarItem
    Friend WithEvents InsertGaugesBarItem1 As DevExpress.DashboardWin.Bars.InsertGaugesBarItem
    Friend WithEvents InsertCardsBarItem1 As DevExpress.DashboardWin.Bars.InsertCardsBarItem
    Friend WithEvents InsertChoroplethMapBarItem1 As DevExpress.DashboardWin.Bars.InsertChoroplethMapBarItem
    Friend WithEvents InsertGeoPointMapBarSubItem1 As DevExpress.DashboardWin.Bars.InsertGeoPointMapBarSubItem
    Friend WithEvents InsertGeoPointMapBarItem1 As DevExpress.DashboardWin.Bars.InsertGeoPointMapBarItem
    Friend WithEvents InsertBubbleMapBarItem1 As DevExpress.DashboardWin.Bars.InsertBubbleMapBarItem
    Friend WithEvents InsertPieMapBarItem1 As DevExpress.DashboardWin.Bars.InsertPieMapBarItem
    Friend WithEvents InsertRangeFilterBarItem1 As DevExpress.DashboardWin.Bars.InsertRangeFilterBarItem
    Friend WithEvents InsertImagesBarSubItem1 As DevExpress.DashboardWin.Bars.InsertImagesBarSubItem
    Friend WithEvents InsertImageBarItem1 As DevExpress.DashboardWin.Bars.InsertImageBarItem
    Friend WithEvents InsertBoundImageBarItem1 As DevExpress.DashboardWin.Bars.InsertBoundImageBarItem
    Friend WithEvents InsertTextBoxBarItem1 As DevExpress.DashboardWin.Bars.InsertTextBoxBarItem
    Friend WithEvents InsertGroupBarItem1 As DevExpress.DashboardWin.Bars.InsertGroupBarItem
    Friend WithEvents DuplicateItemBarItem1 As DevExpress.DashboardWin.Bars.DuplicateItemBarItem
    Friend WithEvents DeleteItemBarItem1 As DevExpress.DashboardWin.Bars.DeleteItemBarItem
    Friend WithEvents RemoveDataItemsBarItem1 As DevExpress.DashboardWin.Bars.RemoveDataItemsBarItem
    Friend WithEvents TransposeItemBarItem1 As DevExpress.DashboardWin.Bars.TransposeItemBarItem
    Friend WithEvents EditRulesBarItem1 As DevExpress.DashboardWin.Bars.EditRulesBarItem
    Friend WithEvents DeleteGroupBarItem1 As DevExpress.DashboardWin.Bars.DeleteGroupBarItem
    Friend WithEvents DashboardTitleBarItem1 As DevExpress.DashboardWin.Bars.DashboardTitleBarItem
    Friend WithEvents SetCurrencyCultureBarItem1 As DevExpress.DashboardWin.Bars.SetCurrencyCultureBarItem
    Friend WithEvents DashboardColorSchemeBarItem1 As DevExpress.DashboardWin.Bars.DashboardColorSchemeBarItem
    Friend WithEvents DashboardAutomaticUpdatesBarItem1 As DevExpress.DashboardWin.Bars.DashboardAutomaticUpdatesBarItem
    Friend WithEvents UpdateDataBarItem1 As DevExpress.DashboardWin.Bars.UpdateDataBarItem
    Friend WithEvents DashboardSkinsBarItem1 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents EditFilterBarItem1 As DevExpress.DashboardWin.Bars.EditFilterBarItem
    Friend WithEvents ClearFilterBarItem1 As DevExpress.DashboardWin.Bars.ClearFilterBarItem
    Friend WithEvents MasterFilterBarItem1 As DevExpress.DashboardWin.Bars.MasterFilterBarItem
    Friend WithEvents MultipleValuesMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.MultipleValuesMasterFilterBarItem
    Friend WithEvents DrillDownBarItem1 As DevExpress.DashboardWin.Bars.DrillDownBarItem
    Friend WithEvents GroupMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.GroupMasterFilterBarItem
    Friend WithEvents GroupIgnoreMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.GroupIgnoreMasterFilterBarItem
    Friend WithEvents IgnoreMasterFiltersBarItem1 As DevExpress.DashboardWin.Bars.IgnoreMasterFiltersBarItem
    Friend WithEvents CrossDataSourceFilteringBarItem1 As DevExpress.DashboardWin.Bars.CrossDataSourceFilteringBarItem
    Friend WithEvents ChartTargetDimensionsArgumentsBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsArgumentsBarItem
    Friend WithEvents ChartTargetDimensionsSeriesBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsSeriesBarItem
    Friend WithEvents ChartTargetDimensionsPointsBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsPointsBarItem
    Friend WithEvents PieTargetDimensionsArgumentsBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsArgumentsBarItem
    Friend WithEvents PieTargetDimensionsSeriesBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsSeriesBarItem
    Friend WithEvents PieTargetDimensionsPointsBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsPointsBarItem
    Friend WithEvents GeoPointMapClusterizationBarItem1 As DevExpress.DashboardWin.Bars.GeoPointMapClusterizationBarItem
    Friend WithEvents ContentAutoArrangeBarItem1 As DevExpress.DashboardWin.Bars.ContentAutoArrangeBarItem
    Friend WithEvents ContentArrangeInColumnsBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangeInColumnsBarItem
End Class
End Namespace
