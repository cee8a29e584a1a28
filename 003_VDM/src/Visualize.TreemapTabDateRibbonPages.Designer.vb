Imports DevExpress.XtraBars.Ribbon

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart11()
        '
        'TreemapToolsRibbonPageCategory1
        '
        Me.TreemapToolsRibbonPageCategory1.Name = "TreemapToolsRibbonPageCategory1"
        Me.TreemapToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage17, Me.DashboardItemDesignRibbonPage18})
        Me.TreemapToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage17
        '
        Me.DataRibbonPage17.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup16, Me.MasterFilterRibbonPageGroup12, Me.InteractivitySettingsRibbonPageGroup16})
        Me.DataRibbonPage17.Name = "DataRibbonPage17"
        Me.DataRibbonPage17.Visible = False
        '
        'FilteringRibbonPageGroup16
        '
        Me.FilteringRibbonPageGroup16.AllowTextClipping = False
        Me.FilteringRibbonPageGroup16.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup16.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup16.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup16.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup16.Name = "FilteringRibbonPageGroup16"
        '
        'MasterFilterRibbonPageGroup12
        '
        Me.MasterFilterRibbonPageGroup12.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup12.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup12.ItemLinks.Add(Me.MasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup12.ItemLinks.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup12.ItemLinks.Add(Me.DrillDownBarItem1)
        Me.MasterFilterRibbonPageGroup12.Name = "MasterFilterRibbonPageGroup12"
        '
        'InteractivitySettingsRibbonPageGroup16
        '
        Me.InteractivitySettingsRibbonPageGroup16.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup16.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup16.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup16.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup16.Name = "InteractivitySettingsRibbonPageGroup16"
        '
        'DashboardItemDesignRibbonPage18
        '
        Me.DashboardItemDesignRibbonPage18.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup18, Me.TreemapLayoutRibbonPageGroup1, Me.TreemapTileLabelsRibbonPageGroup1, Me.TreemapGroupLabelsRibbonPageGroup1, Me.ColoringOptionsRibbonPageGroup6})
        Me.DashboardItemDesignRibbonPage18.Name = "DashboardItemDesignRibbonPage18"
        Me.DashboardItemDesignRibbonPage18.Visible = False
        '
        'CommonItemDesignRibbonPageGroup18
        '
        Me.CommonItemDesignRibbonPageGroup18.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup18.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup18.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup18.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup18.Name = "CommonItemDesignRibbonPageGroup18"
        '
        'TreemapLayoutRibbonPageGroup1
        '
        Me.TreemapLayoutRibbonPageGroup1.AllowTextClipping = False
        Me.TreemapLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TreemapLayoutRibbonPageGroup1.ItemLinks.Add(Me.TreemapSliceAndDiceLayoutAlgorithmBarItem1)
        Me.TreemapLayoutRibbonPageGroup1.ItemLinks.Add(Me.TreemapSquarifiedLayoutAlgorithmBarItem1)
        Me.TreemapLayoutRibbonPageGroup1.ItemLinks.Add(Me.TreemapStripedLayoutAlgorithmBarItem1)
        Me.TreemapLayoutRibbonPageGroup1.ItemLinks.Add(Me.TreemapLayoutDirectionBarItem1)
        Me.TreemapLayoutRibbonPageGroup1.Name = "TreemapLayoutRibbonPageGroup1"
        '
        'TreemapTileLabelsRibbonPageGroup1
        '
        Me.TreemapTileLabelsRibbonPageGroup1.AllowTextClipping = False
        Me.TreemapTileLabelsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TreemapTileLabelsRibbonPageGroup1.ItemLinks.Add(Me.TreemapTileLabelsBarItem1)
        Me.TreemapTileLabelsRibbonPageGroup1.ItemLinks.Add(Me.TreemapTileTooltipsBarItem1)
        Me.TreemapTileLabelsRibbonPageGroup1.Name = "TreemapTileLabelsRibbonPageGroup1"
        '
        'TreemapGroupLabelsRibbonPageGroup1
        '
        Me.TreemapGroupLabelsRibbonPageGroup1.AllowTextClipping = False
        Me.TreemapGroupLabelsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TreemapGroupLabelsRibbonPageGroup1.ItemLinks.Add(Me.TreemapGroupLabelsBarItem1)
        Me.TreemapGroupLabelsRibbonPageGroup1.ItemLinks.Add(Me.TreemapGroupTooltipsBarItem1)
        Me.TreemapGroupLabelsRibbonPageGroup1.Name = "TreemapGroupLabelsRibbonPageGroup1"
        '
        'ColoringOptionsRibbonPageGroup6
        '
        Me.ColoringOptionsRibbonPageGroup6.AllowTextClipping = False
        Me.ColoringOptionsRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ColoringOptionsRibbonPageGroup6.ItemLinks.Add(Me.UseGlobalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup6.ItemLinks.Add(Me.UseLocalColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup6.ItemLinks.Add(Me.EditActualColorsBarItem1)
        Me.ColoringOptionsRibbonPageGroup6.Name = "ColoringOptionsRibbonPageGroup6"
        '
        'TabPageToolsRibbonPageCategory1
        '
        Me.TabPageToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.TabPageToolsRibbonPageCategory1.Name = "TabPageToolsRibbonPageCategory1"
        Me.TabPageToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage18, Me.DashboardItemDesignRibbonPage19})
        Me.TabPageToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage18
        '
        Me.DataRibbonPage18.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.MasterFilterRibbonPageGroup13})
        Me.DataRibbonPage18.Name = "DataRibbonPage18"
        Me.DataRibbonPage18.Visible = False
        '
        'MasterFilterRibbonPageGroup13
        '
        Me.MasterFilterRibbonPageGroup13.AllowTextClipping = False
        Me.MasterFilterRibbonPageGroup13.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.MasterFilterRibbonPageGroup13.ItemLinks.Add(Me.TabPageMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup13.ItemLinks.Add(Me.TabPageIgnoreMasterFilterBarItem1)
        Me.MasterFilterRibbonPageGroup13.Name = "MasterFilterRibbonPageGroup13"
        '
        'DashboardItemDesignRibbonPage19
        '
        Me.DashboardItemDesignRibbonPage19.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup19, Me.TabPageLayoutRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage19.Name = "DashboardItemDesignRibbonPage19"
        Me.DashboardItemDesignRibbonPage19.Visible = False
        '
        'CommonItemDesignRibbonPageGroup19
        '
        Me.CommonItemDesignRibbonPageGroup19.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup19.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup19.ItemLinks.Add(Me.ShowTabPageCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup19.ItemLinks.Add(Me.EditTabPageNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup19.Name = "CommonItemDesignRibbonPageGroup19"
        '
        'TabPageLayoutRibbonPageGroup1
        '
        Me.TabPageLayoutRibbonPageGroup1.AllowTextClipping = False
        Me.TabPageLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TabPageLayoutRibbonPageGroup1.ItemLinks.Add(Me.DisplayItemAsTabPageBarItem1)
        Me.TabPageLayoutRibbonPageGroup1.Name = "TabPageLayoutRibbonPageGroup1"
        '
        'TabContainerToolsRibbonPageCategory1
        '
        Me.TabContainerToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.TabContainerToolsRibbonPageCategory1.Name = "TabContainerToolsRibbonPageCategory1"
        Me.TabContainerToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DashboardItemDesignRibbonPage20})
        Me.TabContainerToolsRibbonPageCategory1.Visible = False
        '
        'DashboardItemDesignRibbonPage20
        '
        Me.DashboardItemDesignRibbonPage20.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.TabContainerReorderTabsRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage20.Name = "DashboardItemDesignRibbonPage20"
        Me.DashboardItemDesignRibbonPage20.Visible = False
        '
        'TabContainerReorderTabsRibbonPageGroup1
        '
        Me.TabContainerReorderTabsRibbonPageGroup1.AllowTextClipping = False
        Me.TabContainerReorderTabsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TabContainerReorderTabsRibbonPageGroup1.ItemLinks.Add(Me.ReorderTabsBarItem1)
        Me.TabContainerReorderTabsRibbonPageGroup1.Name = "TabContainerReorderTabsRibbonPageGroup1"
        '
        'DateFilterToolsRibbonPageCategory1
        '
        Me.DateFilterToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.DateFilterToolsRibbonPageCategory1.Name = "DateFilterToolsRibbonPageCategory1"
        Me.DateFilterToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage19, Me.DashboardItemDesignRibbonPage21})
        Me.DateFilterToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage19
        '
        Me.DataRibbonPage19.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.InteractivitySettingsRibbonPageGroup17})
        Me.DataRibbonPage19.Name = "DataRibbonPage19"
        Me.DataRibbonPage19.Visible = False
        '
        'InteractivitySettingsRibbonPageGroup17
        '
        Me.InteractivitySettingsRibbonPageGroup17.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup17.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup17.ItemLinks.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.InteractivitySettingsRibbonPageGroup17.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup17.Name = "InteractivitySettingsRibbonPageGroup17"
        '
        'DashboardItemDesignRibbonPage21
        '
        Me.DashboardItemDesignRibbonPage21.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.DateFilterLayoutRibbonPageGroup1, Me.DateFilterInteractivityRibbonPageGroup1, Me.CommonItemDesignRibbonPageGroup20})
        Me.DashboardItemDesignRibbonPage21.Name = "DashboardItemDesignRibbonPage21"
        Me.DashboardItemDesignRibbonPage21.Visible = False
        '
        'DateFilterLayoutRibbonPageGroup1
        '
        Me.DateFilterLayoutRibbonPageGroup1.AllowTextClipping = False
        Me.DateFilterLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.DateFilterLayoutRibbonPageGroup1.ItemLinks.Add(Me.DateFilterTypeBarItem1)
        Me.DateFilterLayoutRibbonPageGroup1.ItemLinks.Add(Me.DateFilterArrangementModeBarItem1)
        Me.DateFilterLayoutRibbonPageGroup1.ItemLinks.Add(Me.DateFilterDatePickerLocationBarItem1)
        Me.DateFilterLayoutRibbonPageGroup1.Name = "DateFilterLayoutRibbonPageGroup1"
        '
        'DateFilterInteractivityRibbonPageGroup1
        '
        Me.DateFilterInteractivityRibbonPageGroup1.AllowTextClipping = False
        Me.DateFilterInteractivityRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.DateFilterInteractivityRibbonPageGroup1.ItemLinks.Add(Me.DateFilterEditDateTimePeriodsBarItem1)
        Me.DateFilterInteractivityRibbonPageGroup1.Name = "DateFilterInteractivityRibbonPageGroup1"
        '
        'CommonItemDesignRibbonPageGroup20
        '
        Me.CommonItemDesignRibbonPageGroup20.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup20.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup20.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup20.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup20.Name = "CommonItemDesignRibbonPageGroup20"
        '
        'HomeRibbonPage1
        '
        Me.HomeRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FileRibbonPageGroup1, Me.QuickAccessHistoryRibbonPageGroup1, Me.HistoryRibbonPageGroup1, Me.InsertRibbonPageGroup1, Me.ItemOperationRibbonPageGroup1, Me.GroupOperationRibbonPageGroup1, Me.DashboardDesignRibbonPageGroup1, Me.TabContainerOperationRibbonPageGroup1, Me.TabPageOperationRibbonPageGroup1})
        Me.HomeRibbonPage1.Name = "HomeRibbonPage1"
        '
        'FileRibbonPageGroup1
        '
        Me.FileRibbonPageGroup1.AllowTextClipping = False
        Me.FileRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FileRibbonPageGroup1.ItemLinks.Add(Me.btnSave)
        Me.FileRibbonPageGroup1.Name = "FileRibbonPageGroup1"
        Me.FileRibbonPageGroup1.ShowCaptionButtonMode = CType(1, DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode)
        Me.FileRibbonPageGroup1.State = DevExpress.XtraBars.Ribbon.RibbonPageGroupState.Expanded
        Me.FileRibbonPageGroup1.Text = ""
        '
        'QuickAccessHistoryRibbonPageGroup1
        '
        Me.QuickAccessHistoryRibbonPageGroup1.AllowTextClipping = False
        Me.QuickAccessHistoryRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.QuickAccessHistoryRibbonPageGroup1.ItemLinks.Add(Me.QuickAccessUndoBarItem1)
        Me.QuickAccessHistoryRibbonPageGroup1.ItemLinks.Add(Me.QuickAccessRedoBarItem1)
        Me.QuickAccessHistoryRibbonPageGroup1.Name = "QuickAccessHistoryRibbonPageGroup1"
        Me.QuickAccessHistoryRibbonPageGroup1.ShowCaptionButtonMode = CType(1, DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode)
        Me.QuickAccessHistoryRibbonPageGroup1.State = DevExpress.XtraBars.Ribbon.RibbonPageGroupState.Expanded
        Me.QuickAccessHistoryRibbonPageGroup1.Visible = False
        '
        'HistoryRibbonPageGroup1
        '
        Me.HistoryRibbonPageGroup1.AllowTextClipping = False
        Me.HistoryRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.HistoryRibbonPageGroup1.ItemLinks.Add(Me.UndoBarItem1)
        Me.HistoryRibbonPageGroup1.ItemLinks.Add(Me.RedoBarItem1)
        Me.HistoryRibbonPageGroup1.Name = "HistoryRibbonPageGroup1"
        Me.HistoryRibbonPageGroup1.ShowCaptionButtonMode = CType(1, DevExpress.XtraBars.Commands.Ribbon.ShowCaptionButtonMode)
        Me.HistoryRibbonPageGroup1.State = DevExpress.XtraBars.Ribbon.RibbonPageGroupState.Expanded
        '
        'InsertRibbonPageGroup1
        '
        Me.InsertRibbonPageGroup1.AllowTextClipping = False
        Me.InsertRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertPivotBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertGridBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertChartBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertScatterChartBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertPiesBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertGaugesBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertCardsBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertChoroplethMapBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertGeoPointMapBarSubItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertRangeFilterBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertImagesBarSubItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertTextBoxBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertGroupBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertTreemapBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertTabContainerBarItem1)
        Me.InsertRibbonPageGroup1.ItemLinks.Add(Me.InsertFilterElementSubItem1)
        Me.InsertRibbonPageGroup1.Name = "InsertRibbonPageGroup1"
        '
        'ItemOperationRibbonPageGroup1
        '
        Me.ItemOperationRibbonPageGroup1.AllowTextClipping = False
        Me.ItemOperationRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.DuplicateItemBarItem1)
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.DeleteItemBarItem1)
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.RemoveDataItemsBarItem1)
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.TransposeItemBarItem1)
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.EditRulesBarItem1)
        Me.ItemOperationRibbonPageGroup1.ItemLinks.Add(Me.ConvertDashboardItemTypeBarItem1)
        Me.ItemOperationRibbonPageGroup1.Name = "ItemOperationRibbonPageGroup1"
        Me.ItemOperationRibbonPageGroup1.Visible = False
        '
        'GroupOperationRibbonPageGroup1
        '
        Me.GroupOperationRibbonPageGroup1.AllowTextClipping = False
        Me.GroupOperationRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.GroupOperationRibbonPageGroup1.ItemLinks.Add(Me.DeleteGroupBarItem1)
        Me.GroupOperationRibbonPageGroup1.Name = "GroupOperationRibbonPageGroup1"
        Me.GroupOperationRibbonPageGroup1.Visible = False
        '
        'DashboardDesignRibbonPageGroup1
        '
        Me.DashboardDesignRibbonPageGroup1.AllowTextClipping = False
        Me.DashboardDesignRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.DashboardTitleBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.SetCurrencyCultureBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.DashboardColorSchemeBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.DashboardAutomaticUpdatesBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.UpdateDataBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.LayoutOptionsBarItem1)
        Me.DashboardDesignRibbonPageGroup1.ItemLinks.Add(Me.DashboardParametersBarItem1)
        Me.DashboardDesignRibbonPageGroup1.Name = "DashboardDesignRibbonPageGroup1"
        '
        'TabContainerOperationRibbonPageGroup1
        '
        Me.TabContainerOperationRibbonPageGroup1.AllowTextClipping = False
        Me.TabContainerOperationRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TabContainerOperationRibbonPageGroup1.ItemLinks.Add(Me.DeleteTabContainerBarItem1)
        Me.TabContainerOperationRibbonPageGroup1.Name = "TabContainerOperationRibbonPageGroup1"
        Me.TabContainerOperationRibbonPageGroup1.Visible = False
        '
        'TabPageOperationRibbonPageGroup1
        '
        Me.TabPageOperationRibbonPageGroup1.AllowTextClipping = False
        Me.TabPageOperationRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.TabPageOperationRibbonPageGroup1.ItemLinks.Add(Me.DeleteTabPageBarItem1)
        Me.TabPageOperationRibbonPageGroup1.Name = "TabPageOperationRibbonPageGroup1"
        Me.TabPageOperationRibbonPageGroup1.Visible = False
        '
        'DataSourceRibbonPage1
        '
        Me.DataSourceRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.DataSourceRibbonPageGroup1, Me.DataSourceFilteringRibbonPageGroup1})
        Me.DataSourceRibbonPage1.Name = "DataSourceRibbonPage1"
        '
        'DataSourceRibbonPageGroup1
        '
        Me.DataSourceRibbonPageGroup1.AllowTextClipping = False
        Me.DataSourceRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.DataSourceRibbonPageGroup1.ItemLinks.Add(Me.AddCalculatedFieldBarItem1)
        Me.DataSourceRibbonPageGroup1.Name = "DataSourceRibbonPageGroup1"
        '
        'DataSourceFilteringRibbonPageGroup1
        '
        Me.DataSourceFilteringRibbonPageGroup1.AllowTextClipping = False
        Me.DataSourceFilteringRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.DataSourceFilteringRibbonPageGroup1.ItemLinks.Add(Me.EditDataSourceFilterBarItem1)
        Me.DataSourceFilteringRibbonPageGroup1.ItemLinks.Add(Me.ClearDataSourceFilterBarItem1)
        Me.DataSourceFilteringRibbonPageGroup1.Name = "DataSourceFilteringRibbonPageGroup1"
        Me.DataSourceFilteringRibbonPageGroup1.Visible = False
        '
        'DashboardPopupMenu1
        '
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.ShowItemCaptionBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DuplicateItemBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DeleteItemBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.ConvertDashboardItemTypeBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.RemoveDataItemsBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.TransposeItemBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.EditRulesBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.EditItemNamesBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DeleteGroupBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DeleteTabContainerBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DeleteTabPageBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.EditFilterBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.UpdateDataBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.MapLoadBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.MapImportBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.MapDefaultShapefileBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.MapFullExtentBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.ImageLoadBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.ImageImportBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.TextBoxEditTextBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.TextBoxInsertFieldBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.RangeFilterEditDateTimePeriodsBarItem1, True)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.DateFilterEditDateTimePeriodsBarItem1)
        Me.DashboardPopupMenu1.ItemLinks.Add(Me.PivotResetLayoutOptionsBarItem1, True)
        Me.DashboardPopupMenu1.Name = "DashboardPopupMenu1"
        Me.DashboardPopupMenu1.Ribbon = Me.RibbonControl1
        '
        'DashboardBarController1
        '
        Me.DashboardBarController1.BarItems.Add(Me.QuickAccessUndoBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.QuickAccessRedoBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.UndoBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.RedoBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.EditDataSourceFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ClearDataSourceFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertPivotBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertGridBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertChartBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertScatterChartBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertPiesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertGaugesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertCardsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertChoroplethMapBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertGeoPointMapBarSubItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertGeoPointMapBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertBubbleMapBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertPieMapBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertRangeFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertImagesBarSubItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertImageBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertBoundImageBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertTextBoxBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.InsertGroupBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DuplicateItemBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DeleteItemBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.RemoveDataItemsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.TransposeItemBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.EditRulesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DeleteGroupBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DashboardTitleBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.SetCurrencyCultureBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DashboardColorSchemeBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DashboardAutomaticUpdatesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.UpdateDataBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DashboardSkinsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.EditFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ClearFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.MasterFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.MultipleValuesMasterFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.DrillDownBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GroupMasterFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GroupIgnoreMasterFilterBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.CrossDataSourceFilteringBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartTargetDimensionsArgumentsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartTargetDimensionsSeriesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartTargetDimensionsPointsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieTargetDimensionsArgumentsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieTargetDimensionsSeriesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieTargetDimensionsPointsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GeoPointMapClusterizationBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ContentAutoArrangeBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ContentArrangeInColumnsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ContentArrangeInRowsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ContentArrangementCountBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridHorizontalLinesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridVerticalLinesBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridBandedRowsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridMergeCellsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridColumnHeadersBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridWordWrapBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridAutoFitToContentsColumnWidthModeBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.GridAutoFitToGridColumnWidthModeBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ManualGridColumnWidthModeBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartRotateBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartXAxisSettingsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartYAxisSettingsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ScatterChartRotateBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ScatterChartXAxisSettingsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ScatterChartYAxisSettingsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ScatterChartPointLabelOptionsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ChartShowLegendBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.ScatterChartShowLegendBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsNoneBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelArgumentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsValueBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsArgumentAndValueBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsValueAndPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsArgumentAndPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsDataLabelsArgumentValueAndPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieTooltipsBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsNoneBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsArgumentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsValueBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsArgumentAndValueBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsValueAndPercentBarItem1)
        Me.DashboardBarController1.BarItems.Add(Me.PieLabelsTooltipsArgumentAndPercentBarItem1)
    End Sub

End Class
