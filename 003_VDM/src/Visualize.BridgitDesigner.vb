' Connects the Visualize form's dashboard designer to Bridgit's preview workflow. It builds the
' designer's ribbon components, runs work on the UI thread, publishes progress text, and captures
' or restores snapshot checkpoints of the dashboard. It also lists tab pages the view hides, and
' decides whether Bridgit may be pinned to this designer. Preview candidates are made with a
' Create overload, registered by id on the form that shows their dashboard through ToCache, and
' later applied by ApplyIfStillTargetAsync. That apply succeeds only while the target is still the
' same dashboard object and the candidate is not dirty.
Partial Public Class Visualize

    ''' <summary>
    ''' The second step of InitializeComponent: creates the ribbon pages, groups, bar items and
    ''' dialogs the other steps set up but none creates.
    ''' </summary>
    Private Sub InitializeComponentPart2()
        Me.FileRibbonPage1 = New DevExpress.XtraRichEdit.UI.FileRibbonPage()
        Me.CommonRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.CommonRibbonPageGroup()
        Me.HomeRibbonPage2 = New DevExpress.XtraRichEdit.UI.HomeRibbonPage()
        Me.ClipboardRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup()
        Me.FontRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.FontRibbonPageGroup()
        Me.ParagraphRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup()
        Me.EditingRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup()
        Me.InsertRibbonPage1 = New DevExpress.XtraRichEdit.UI.InsertRibbonPage()
        Me.TablesRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TablesRibbonPageGroup()
        Me.IllustrationsRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.IllustrationsRibbonPageGroup()
        Me.LinksRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.LinksRibbonPageGroup()
        Me.SymbolsRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.SymbolsRibbonPageGroup()
        Me.PageLayoutRibbonPage1 = New DevExpress.XtraRichEdit.UI.PageLayoutRibbonPage()
        Me.PageBackgroundRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.PageBackgroundRibbonPageGroup()
        Me.FloatingPictureToolsFormatPage1 = New DevExpress.XtraRichEdit.UI.FloatingPictureToolsFormatPage()
        Me.FloatingPictureToolsShapeStylesPageGroup1 = New DevExpress.XtraRichEdit.UI.FloatingPictureToolsShapeStylesPageGroup()
        Me.FloatingPictureToolsArrangePageGroup1 = New DevExpress.XtraRichEdit.UI.FloatingPictureToolsArrangePageGroup()
        Me.DataSourceRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.DataSourceRibbonPageGroup()
        Me.DashboardPopupMenu1 = New DevExpress.DashboardWin.DashboardPopupMenu()
        Me.DashboardBarController1 = New DevExpress.DashboardWin.Bars.DashboardBarController()
        Me.TextBoxEditorBarController1 = New DevExpress.DashboardWin.Bars.TextBoxEditorBarController()
        Me.FileSaveBarItem1 = New DevExpress.DashboardWin.Bars.FileSaveBarItem()
        Me.FileOpenBarItem1 = New DevExpress.DashboardWin.Bars.FileOpenBarItem()
        Me.FileNewBarItem1 = New DevExpress.DashboardWin.Bars.FileNewBarItem()
        Me.DashboardBackstageRecentTab1 = New DevExpress.DashboardWin.Bars.DashboardBackstageRecentTab()
        Me.RecentDashboardsControl1 = New DevExpress.DashboardWin.Bars.RecentDashboardsControl()
        Me.BackstageViewClientControl1 = New DevExpress.XtraBars.Ribbon.BackstageViewClientControl()
        Me.DashboardBackstageSaveAsButton1 = New DevExpress.DashboardWin.Bars.DashboardBackstageSaveAsButton()
        Me.DashboardBackstageSaveButton1 = New DevExpress.DashboardWin.Bars.DashboardBackstageSaveButton()
        Me.DashboardBackstageOpenButton1 = New DevExpress.DashboardWin.Bars.DashboardBackstageOpenButton()
        Me.DashboardBackstageNewButton1 = New DevExpress.DashboardWin.Bars.DashboardBackstageNewButton()
        Me.TreemapToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.TreemapToolsRibbonPageCategory()
        Me.DataRibbonPage17 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup16 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup12 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup16 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage18 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup18 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.TreemapLayoutRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TreemapLayoutRibbonPageGroup()
        Me.TreemapTileLabelsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TreemapTileLabelsRibbonPageGroup()
        Me.TreemapGroupLabelsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TreemapGroupLabelsRibbonPageGroup()
        Me.ColoringOptionsRibbonPageGroup6 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.ConvertToPivotBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToPivotBarItem()
        Me.GridToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.GridToolsRibbonPageCategory()
        Me.DataRibbonPage2 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage1 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.GridStyleRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GridStyleRibbonPageGroup()
        Me.GridLayoutRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GridLayoutRibbonPageGroup()
        Me.GridColumnWidthModeRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GridColumnWidthModeRibbonPageGroup()
        Me.ChartToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.ChartToolsRibbonPageCategory()
        Me.DataRibbonPage3 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.TargetDimensionsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TargetDimensionsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage2 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ChartLayoutPageGroup1 = New DevExpress.DashboardWin.Bars.ChartLayoutPageGroup()
        Me.ChartLegendPositionPageGroup1 = New DevExpress.DashboardWin.Bars.ChartLegendPositionPageGroup()
        Me.ChartStylePageGroup1 = New DevExpress.DashboardWin.Bars.ChartStylePageGroup()
        Me.ColoringOptionsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.ScatterChartToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.ScatterChartToolsRibbonPageCategory()
        Me.DataRibbonPage4 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage3 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ScatterChartLayoutPageGroup1 = New DevExpress.DashboardWin.Bars.ScatterChartLayoutPageGroup()
        Me.ScatterChartPointLabelPageGroup1 = New DevExpress.DashboardWin.Bars.ScatterChartPointLabelPageGroup()
        Me.ScatterChartLegendPositionPageGroup1 = New DevExpress.DashboardWin.Bars.ScatterChartLegendPositionPageGroup()
        Me.ColoringOptionsRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.PiesToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.PiesToolsRibbonPageCategory()
        Me.DataRibbonPage5 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup5 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup5 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.TargetDimensionsRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.TargetDimensionsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage4 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ContentArrangementRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup()
        Me.PieLabelsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.PieLabelsRibbonPageGroup()
        Me.PieStyleRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.PieStyleRibbonPageGroup()
        Me.ColoringOptionsRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.GaugesToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.GaugesToolsRibbonPageCategory()
        Me.DataRibbonPage6 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup6 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup5 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup6 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage5 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup5 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ContentArrangementRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup()
        Me.GaugeStyleRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GaugeStyleRibbonPageGroup()
        Me.GaugesLabelsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GaugesLabelsRibbonPageGroup()
        Me.CardsToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.CardsToolsRibbonPageCategory()
        Me.DataRibbonPage7 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup7 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup6 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup7 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage6 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup6 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ContentArrangementRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup()
        Me.RangeFilterToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.RangeFilterToolsRibbonPageCategory()
        Me.DataRibbonPage8 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup8 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup8 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage10 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup10 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.RangeFilterSeriesTypeRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.RangeFilterSeriesTypeRibbonPageGroup()
        Me.RangeFilterInteractivityRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.RangeFilterInteractivityRibbonPageGroup()
        Me.ColoringOptionsRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.ChoroplethMapToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.ChoroplethMapToolsRibbonPageCategory()
        Me.DataRibbonPage9 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup9 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup7 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup9 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage12 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup12 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.MapShapefileRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup()
        Me.MapNavigationPageGroup1 = New DevExpress.DashboardWin.Bars.MapNavigationPageGroup()
        Me.MapShapeLabelsAttributePageGroup1 = New DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup()
        Me.MapLegendPositionPageGroup1 = New DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup()
        Me.GeoPointMapToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.GeoPointMapToolsRibbonPageCategory()
        Me.DataRibbonPage10 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup10 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup8 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup10 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.GeoPointMapClusterizationRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage13 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup13 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.MapShapefileRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup()
        Me.MapNavigationPageGroup2 = New DevExpress.DashboardWin.Bars.MapNavigationPageGroup()
        Me.MapShapeLabelsAttributePageGroup2 = New DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup()
        Me.BubbleMapToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.BubbleMapToolsRibbonPageCategory()
        Me.DataRibbonPage11 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup11 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup9 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup11 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.GeoPointMapClusterizationRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage14 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup14 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.MapShapefileRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup()
        Me.MapNavigationPageGroup3 = New DevExpress.DashboardWin.Bars.MapNavigationPageGroup()
        Me.MapShapeLabelsAttributePageGroup3 = New DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup()
        Me.MapLegendPositionPageGroup2 = New DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup()
        Me.WeightedLegendPageGroup1 = New DevExpress.DashboardWin.Bars.WeightedLegendPageGroup()
        Me.PieMapToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.PieMapToolsRibbonPageCategory()
        Me.DataRibbonPage12 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup12 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.MasterFilterRibbonPageGroup10 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup12 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.GeoPointMapClusterizationRibbonPageGroup3 = New DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage15 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup15 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.MapShapefileRibbonPageGroup4 = New DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup()
        Me.MapNavigationPageGroup4 = New DevExpress.DashboardWin.Bars.MapNavigationPageGroup()
        Me.MapShapeLabelsAttributePageGroup4 = New DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup()
        Me.MapLegendPositionPageGroup3 = New DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup()
        Me.WeightedLegendPageGroup2 = New DevExpress.DashboardWin.Bars.WeightedLegendPageGroup()
        Me.PieMapOptionsPageGroup1 = New DevExpress.DashboardWin.Bars.PieMapOptionsPageGroup()
        Me.ColoringOptionsRibbonPageGroup5 = New DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup()
        Me.FilterElementToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.FilterElementToolsRibbonPageCategory()
        Me.DataRibbonPage13 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup13 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup13 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage17 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup17 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.FilterElementTypeRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.FilterElementTypeRibbonPageGroup()
        Me.TreeViewLayoutRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TreeViewLayoutRibbonPageGroup()
        Me.FilterElementItemOptionsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.FilterElementItemOptionsRibbonPageGroup()
        Me.BoundImageToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.BoundImageToolsRibbonPageCategory()
        Me.DataRibbonPage14 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup14 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup14 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage8 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup8 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ImageSizeModeRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup()
        Me.ImageAlignmentRibbonPageGroup2 = New DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup()
        Me.TextBoxToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.TextBoxToolsRibbonPageCategory()
        Me.DataRibbonPage15 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.FilteringRibbonPageGroup15 = New DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup()
        Me.InteractivitySettingsRibbonPageGroup15 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage9 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup9 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.TextBoxEditingRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TextBoxEditingRibbonPageGroup()
        Me.GroupToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.GroupToolsRibbonPageCategory()
        Me.DataRibbonPage16 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.MasterFilterRibbonPageGroup11 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage16 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup16 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ImageToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.ImageToolsRibbonPageCategory()
        Me.DashboardItemDesignRibbonPage7 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup7 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.ImageOpenRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ImageOpenRibbonPageGroup()
        Me.ImageSizeModeRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup()
        Me.ImageAlignmentRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup()
        Me.TextBoxEditorRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.TextBoxEditorRibbonPageCategory()
        Me.TableDesignRibbonPage1 = New DevExpress.XtraRichEdit.UI.TableDesignRibbonPage()
        Me.TableStyleOptionsRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableStyleOptionsRibbonPageGroup()
        Me.TableStylesRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableStylesRibbonPageGroup()
        Me.TableDrawBordersRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableDrawBordersRibbonPageGroup()
        Me.TableLayoutRibbonPage1 = New DevExpress.XtraRichEdit.UI.TableLayoutRibbonPage()
        Me.TableTableRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableTableRibbonPageGroup()
        Me.TableRowsAndColumnsRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableRowsAndColumnsRibbonPageGroup()
        Me.TableMergeRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableMergeRibbonPageGroup()
        Me.TableCellSizeRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableCellSizeRibbonPageGroup()
        Me.TableAlignmentRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.TableAlignmentRibbonPageGroup()
        Me.HomeRibbonPage1 = New DevExpress.DashboardWin.Bars.HomeRibbonPage()
        Me.FileRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.FileRibbonPageGroup()
        Me.QuickAccessHistoryRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.QuickAccessHistoryRibbonPageGroup()
        Me.HistoryRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.HistoryRibbonPageGroup()
        Me.InsertRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.InsertRibbonPageGroup()
        Me.ItemOperationRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.ItemOperationRibbonPageGroup()
        Me.GroupOperationRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GroupOperationRibbonPageGroup()
        Me.DashboardDesignRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.DashboardDesignRibbonPageGroup()
        Me.DataSourceRibbonPage1 = New DevExpress.DashboardWin.Bars.DataSourceRibbonPage()
        Me.IndicatorsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.IndicatorsRibbonPageGroup()
        Me.ConvertToGridBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToGridBarItem()
        Me.ConvertToChartBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToChartBarItem()
        Me.ConvertToScatterChartBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToScatterChartBarItem()
        Me.ConvertToPieBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToPieBarItem()
        Me.ConvertToGaugeBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToGaugeBarItem()
        Me.ConvertToCardBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToCardBarItem()
        Me.ConvertToChoroplethMapBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToChoroplethMapBarItem()
        Me.ConvertGeoPointMapBaseBarItem2 = New DevExpress.DashboardWin.Bars.ConvertGeoPointMapBaseBarItem()
        Me.ConvertToGeoPointMapBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToGeoPointMapBarItem()
        Me.ConvertToBubbleMapBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToBubbleMapBarItem()
        Me.ConvertToPieMapBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToPieMapBarItem()
        Me.ConvertToRangeFilterBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToRangeFilterBarItem()
        Me.ConvertToFilterElementsBaseBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToFilterElementsBaseBarItem()
        Me.ConvertToComboBoxBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToComboBoxBarItem()
        Me.ConvertToListBoxBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToListBoxBarItem()
        Me.ConvertToTreeViewBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToTreeViewBarItem()
        Me.ConvertToBoundImageBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToBoundImageBarItem()
        Me.ConvertToTextBoxBarItem2 = New DevExpress.DashboardWin.Bars.ConvertToTextBoxBarItem()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.TreeViewOptionsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TreeViewOptionsRibbonPageGroup()
        Me.DataSourceFilteringRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.DataSourceFilteringRibbonPageGroup()
        Me.TabPageToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.TabPageToolsRibbonPageCategory()
        Me.DataRibbonPage18 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.MasterFilterRibbonPageGroup13 = New DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage19 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.CommonItemDesignRibbonPageGroup19 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
        Me.TabPageLayoutRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TabPageLayoutRibbonPageGroup()
        Me.TabContainerToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.TabContainerToolsRibbonPageCategory()
        Me.DashboardItemDesignRibbonPage20 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.TabContainerReorderTabsRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TabContainerReorderTabsRibbonPageGroup()
        Me.TabContainerOperationRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TabContainerOperationRibbonPageGroup()
        Me.TabPageOperationRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.TabPageOperationRibbonPageGroup()
        Me.DateFilterToolsRibbonPageCategory1 = New DevExpress.DashboardWin.Bars.DateFilterToolsRibbonPageCategory()
        Me.DataRibbonPage19 = New DevExpress.DashboardWin.Bars.DataRibbonPage()
        Me.InteractivitySettingsRibbonPageGroup17 = New DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup()
        Me.DashboardItemDesignRibbonPage21 = New DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage()
        Me.DateFilterLayoutRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.DateFilterLayoutRibbonPageGroup()
        Me.DateFilterInteractivityRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.DateFilterInteractivityRibbonPageGroup()
        Me.GridFilterRibbonPageGroup1 = New DevExpress.DashboardWin.Bars.GridFilterRibbonPageGroup()
        Me.CommonItemDesignRibbonPageGroup20 = New DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup()
    End Sub

    ''' <summary>Runs the function on the UI thread and hands back its result.</summary>
    Private Overloads Function Invoke(Of T)(method As Func(Of T)) As T
        ' Control.Invoke runs the delegate on the thread that owns the form's handle and waits for
        ' it, then returns Object; the cast brings it back to T.
        Return DirectCast(MyBase.Invoke(method), T)
    End Function

    ''' <summary>
    ''' Shows the status as the designer's progress text and hands it to the chat that shows it.
    ''' Runs on the UI thread.
    ''' </summary>
    Private Sub PublishVisualizeDesignerProgress(statusText As String)
        ' A Nothing status is stored as "", so the progress field never holds Nothing.
        visualizeDesignerProgressText = If(statusText, "")
        VisualizeDesignerProgressUpdate.Publish(designerChatId, visualizeDesignerProgressText, "active", "")
    End Sub

    ''' <summary>The id a measure is named by in the item data and in the contracts Bridgit writes.</summary>
    Private Shared Function SerializeAiTarget(measure As DevExpress.DashboardCommon.Measure) As String
        ' The null-conditional yields "" when either the measure or its UniqueId is Nothing.
        Return If(measure?.UniqueId, "")
    End Function

    ''' <summary>The layout, data bindings and selection to go back to if a preview step fails.</summary>
    Private Function CreateVisualizeDesignerNativeLayoutUndoCheckpoint(label As String) As VisualizeDesignerDashboardSnapshot
        ' The event is logged before the snapshot is taken, so the label is recorded even if the
        ' capture throws.
        BridgitChatLogger.LogEvent(designerChatId, "visualize_designer.checkpoint", label, "", "VisualizeDesigner")
        Return CaptureVisualizeDesignerSnapshot(DashboardDesigner1.Dashboard)
    End Function

    ''' <summary>
    ''' Puts the checkpoint back into the designer's dashboard while the request still owns the
    ''' host; True when the restore was verified.
    ''' </summary>
    Private Function RollbackVisualizeDesignerNativeLayoutUndoCheckpointAsync(checkpoint As VisualizeDesignerDashboardSnapshot, ownsHost As Func(Of Boolean)) As Task(Of Boolean)
        ' Ownership is checked before anything is touched: a missing checkpoint or a lost host
        ' returns False and leaves the dashboard as it is.
        If checkpoint Is Nothing OrElse Not ownsHost() Then Return Task.FromResult(False)
        ' The restore runs synchronously and is only wrapped in a completed task so callers can
        ' await it.
        Return Task.FromResult(RestoreVisualizeDesignerSnapshot(DashboardDesigner1.Dashboard, checkpoint))
    End Function

    ''' <summary>
    ''' Repaints the designer and lists the tab pages the view does not show, whose items the
    ''' page captures reach only by selecting them.
    ''' </summary>
    Private Function RefreshVisualizeDesignerHiddenSectionVisibility(dashboard As DevExpress.DashboardCommon.Dashboard) As System.Text.StringBuilder
        Dim evidence As New System.Text.StringBuilder()
        ' The designer is repainted even when no dashboard is given; that case then returns the
        ' empty builder.
        DashboardDesigner1.Refresh()
        If dashboard Is Nothing Then Return evidence
        evidence.AppendLine("## Hidden sections")
        For Each tabContainer In dashboard.Items.OfType(Of DevExpress.DashboardCommon.TabContainerDashboardItem)()
            ' A container with no selected page gives "", which matches no page name, so all of
            ' its pages are listed.
            Dim selected = If(DashboardDesigner1.GetSelectedTabPage(tabContainer.ComponentName), "")
            For Each page In tabContainer.TabPages
                ' The comparison is ordinal and case-sensitive; only the page whose name equals
                ' the selected one is left out.
                If Not String.Equals(page.ComponentName, selected, StringComparison.Ordinal) Then
                    evidence.AppendLine($"Container {tabContainer.ComponentName}: page {page.ComponentName} ({page.Name}) is not shown until selected.")
                End If
            Next
        Next
        Return evidence
    End Function

    ''' <summary>
    ''' A preview candidate as the native preview builds it: the dashboard it was taken from, its
    ''' layout XML, the rendered evidence and images, and the data evidence behind it.
    ''' </summary>
    Partial Private NotInheritable Class VisualizeDesignerCandidate
        ''' <summary>
        ''' A fresh hyphen-free GUID for each candidate, used as its key in the form's candidate
        ''' cache.
        ''' </summary>
        Public Property CandidateId As String = Guid.NewGuid().ToString("N")
        Public Property Name As String = ""
        Public Property Dashboard As DevExpress.DashboardCommon.Dashboard
        Public Property Visualization As String = ""
        Public Property TargetVisualization As String = ""
        Public Property PreviewImages As New List(Of Byte())
        Public Property InitialEvidence As New List(Of VisualizeDesignerAssistantEvidence)
        Public Property AssistantEvidence As New List(Of VisualizeDesignerAssistantEvidence)
        Public Property Instructions As String = ""
        ''' <summary>
        ''' Once set, ApplyIfStillTargetAsync refuses the candidate as stale.
        ''' </summary>
        Public Property Dirty As Boolean
        ''' <summary>
        ''' Set only by ToCache; until then it is Nothing, and the reload passed to the refresh
        ''' callback does nothing.
        ''' </summary>
        Private owner As Visualize

        ''' <summary>The layout XML as it was when the candidate was made; Nothing without one.</summary>
        Public ReadOnly Property ImmutableDashboard As Byte()
            Get
                ' A new byte array is encoded from Visualization on each read, so callers cannot
                ' alter the stored layout through it.
                Return If(String.IsNullOrWhiteSpace(Visualization), Nothing, System.Text.Encoding.UTF8.GetBytes(Visualization))
            End Get
        End Property

        ''' <summary>A candidate with no images; its data evidence is both the initial and the assistant's.</summary>
        Public Shared Function Create(dashboard As DevExpress.DashboardCommon.Dashboard, name As String, visualization As String, image As Byte(), initialEvidence As List(Of VisualizeDesignerAssistantEvidence), assistantEvidence As List(Of VisualizeDesignerAssistantEvidence), instructions As String) As VisualizeDesignerCandidate
            ' Calls the evidence overload with "" as the target. The image is kept only when it
            ' has at least one byte.
            Dim candidate = Create(dashboard, name, visualization, "", initialEvidence, assistantEvidence, instructions)
            If image IsNot Nothing AndAlso image.Length > 0 Then candidate.PreviewImages.Add(image)
            Return candidate
        End Function

        Public Shared Function Create(dashboard As DevExpress.DashboardCommon.Dashboard, name As String, visualization As String, targetVisualization As String, initialEvidence As List(Of VisualizeDesignerAssistantEvidence), assistantEvidence As List(Of VisualizeDesignerAssistantEvidence), instructions As String) As VisualizeDesignerCandidate
            ' When assistantEvidence is Nothing, AssistantEvidence falls back to the initial
            ' evidence, and the two properties then hold the same list instance.
            Return New VisualizeDesignerCandidate With {
                .Dashboard = dashboard, .Name = If(name, ""), .Visualization = If(visualization, ""),
                .TargetVisualization = If(targetVisualization, ""), .Instructions = If(instructions, ""),
                .InitialEvidence = If(initialEvidence, New List(Of VisualizeDesignerAssistantEvidence)()),
                .AssistantEvidence = If(assistantEvidence, If(initialEvidence, New List(Of VisualizeDesignerAssistantEvidence)()))}
        End Function

        ''' <summary>A rendered candidate: its images and the rendered evidence text, which becomes its target.</summary>
        Public Shared Function Create(dashboard As DevExpress.DashboardCommon.Dashboard, name As String, visualization As String, targetVisualization As String, images As List(Of Byte()), renderedEvidence As String, instructions As String) As VisualizeDesignerCandidate
            ' Non-empty rendered evidence replaces the target text. The typed Nothing selects the
            ' evidence-list overload over this images-and-string one.
            Dim candidate = Create(dashboard, name, visualization, If(String.IsNullOrEmpty(renderedEvidence), targetVisualization, renderedEvidence), CType(Nothing, List(Of VisualizeDesignerAssistantEvidence)), Nothing, instructions)
            If images IsNot Nothing Then candidate.PreviewImages.AddRange(images)
            Return candidate
        End Function

        ''' <summary>A candidate whose images are the retained ones, keeping both kinds of evidence.</summary>
        Public Shared Function CreateBounded(dashboard As DevExpress.DashboardCommon.Dashboard, name As String, visualization As String, targetVisualization As String, images As List(Of Byte()), initialEvidence As List(Of VisualizeDesignerAssistantEvidence), assistantEvidence As List(Of VisualizeDesignerAssistantEvidence), instructions As String) As VisualizeDesignerCandidate
            ' Identical to the evidence overload, with the given images appended in order.
            Dim candidate = Create(dashboard, name, visualization, targetVisualization, initialEvidence, assistantEvidence, instructions)
            If images IsNot Nothing Then candidate.PreviewImages.AddRange(images)
            Return candidate
        End Function

        ''' <summary>
        ''' Keeps the candidate with the Visualize form showing its dashboard, so a later commit or
        ''' discard finds it by id; returns the id.
        ''' </summary>
        Public Function ToCache() As String
            ' Picks the first open Visualize form whose designer holds this exact dashboard
            ' object. If there is none, the candidate is not cached, but its id is still returned.
            owner = Application.OpenForms.OfType(Of Visualize)().FirstOrDefault(Function(form) form.DashboardDesigner1.Dashboard Is Dashboard)
            ' Assigning through the indexer replaces any entry with the same id instead of
            ' throwing.
            If owner IsNot Nothing Then owner.visualizeDesignerCandidates(CandidateId) = Me
            Return CandidateId
        End Function

        ''' <summary>
        ''' Loads the candidate's layout into the target when it is still the dashboard the candidate
        ''' was taken from, then refreshes its data. A changed target gives a stale result.
        ''' </summary>
        Public Async Function ApplyIfStillTargetAsync(target As DevExpress.DashboardCommon.Dashboard, refresh As Func(Of VisualizeDesignerApplyResult, Func(Of Task), Task), cancellationToken As Threading.CancellationToken) As Task(Of VisualizeDesignerApplyResult)
            ' Cancellation is checked only here, before the target is changed.
            cancellationToken.ThrowIfCancellationRequested()
            ' The check is by reference: a different Dashboard object with an identical layout
            ' still counts as changed.
            If target Is Nothing OrElse target IsNot Dashboard Then
                Return New VisualizeDesignerApplyResult With {.StaleState = True, .CandidateId = CandidateId, .ErrorMessage = "The dashboard changed after the preview was prepared. The candidate was discarded."}
            End If
            If Dirty Then
                Return New VisualizeDesignerApplyResult With {.StaleState = True, .CandidateId = CandidateId, .ErrorMessage = "The preview dashboard changed while it was rendered. The candidate was discarded."}
            End If
            Using stream As New IO.MemoryStream(ImmutableDashboard, False)
                ' The target's layout is replaced before the refresh callback runs, so refresh
                ' sees the applied design.
                target.LoadFromXml(stream)
            End Using
            ' ToList copies the image list, so later additions to the candidate do not change the
            ' result; the byte arrays themselves are shared.
            Dim result As New VisualizeDesignerApplyResult With {
                .Success = True, .CandidateId = CandidateId, .RenderedEvidence = TargetVisualization,
                .RenderedImages = PreviewImages.ToList(), .StatusMarkdown = $"Applied the previewed design of {Name}."}
            ' The refresh callback gets the result and a reload function. Data reloads only if the
            ' callback invokes that function, and it is a no-op when the candidate was never
            ' cached.
            Await refresh(result, Function()
                                      owner?.DashboardDesigner1.ReloadData()
                                      Return Task.CompletedTask
                                  End Function)
            Return result
        End Function
    End Class

    ''' <summary>True while the designer shows a dashboard, is healthy and is not applying a change.</summary>
    Friend Function CanStartBridgitLoadedViewMessage() As Boolean
        ' Every condition must hold: the form is neither disposed nor disposing, a dashboard is
        ' loaded, the host is healthy, and no change is being applied.
        Return Not IsDisposed AndAlso Not Disposing AndAlso DashboardDesigner1?.Dashboard IsNot Nothing AndAlso designerBridgitHostHealthy AndAlso Not designerMutationInProgress
    End Function

    ''' <summary>
    ''' Pins Bridgit to this designer for the dashboard it has loaded; not opened when the request
    ''' no longer owns it or the designer cannot take the message.
    ''' </summary>
    Friend Function PointBridgitAtLoadedView(token As Threading.CancellationToken, owns As Func(Of Boolean)) As Task(Of BridgitWorkContextOpenResult)
        ' Cancellation is raised as an exception rather than returned as a not-opened result.
        token.ThrowIfCancellationRequested()
        ' Ownership is tested first; either failure returns Opened False without pinning.
        If Not owns() OrElse Not CanStartBridgitLoadedViewMessage() Then Return Task.FromResult(New BridgitWorkContextOpenResult With {.Opened = False})
        ' The pin completes synchronously, before the result naming this form as owner is
        ' returned.
        PinStandaloneBridgitToVisualizeDesigner()
        Return Task.FromResult(New BridgitWorkContextOpenResult With {.Opened = True, .Owner = Me})
    End Function

End Class
