Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.DashboardWin.Bars
Imports DevExpress.XtraBars

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart7()
        Dim ChartInsideHorizontalLegendGalleryGroup1 As ChartInsideHorizontalLegendGalleryGroup = New ChartInsideHorizontalLegendGalleryGroup()
        Dim ChartLegendInsideTopLeftHorizontalGalleryItem1 As ChartLegendInsideTopLeftHorizontalGalleryItem = New ChartLegendInsideTopLeftHorizontalGalleryItem()
        Dim ChartLegendInsideTopCenterHorizontalGalleryItem1 As ChartLegendInsideTopCenterHorizontalGalleryItem = New ChartLegendInsideTopCenterHorizontalGalleryItem()
        Dim ChartLegendInsideTopRightHorizontalGalleryItem1 As ChartLegendInsideTopRightHorizontalGalleryItem = New ChartLegendInsideTopRightHorizontalGalleryItem()
        Dim ChartLegendInsideBottomLeftHorizontalGalleryItem1 As ChartLegendInsideBottomLeftHorizontalGalleryItem = New ChartLegendInsideBottomLeftHorizontalGalleryItem()
        Dim ChartLegendInsideBottomCenterHorizontalGalleryItem1 As ChartLegendInsideBottomCenterHorizontalGalleryItem = New ChartLegendInsideBottomCenterHorizontalGalleryItem()
        Dim ChartLegendInsideBottomRightHorizontalGalleryItem1 As ChartLegendInsideBottomRightHorizontalGalleryItem = New ChartLegendInsideBottomRightHorizontalGalleryItem()
        Dim ChartInsideVerticalLegendGalleryGroup1 As ChartInsideVerticalLegendGalleryGroup = New ChartInsideVerticalLegendGalleryGroup()
        Dim ChartLegendInsideTopLeftVerticalGalleryItem1 As ChartLegendInsideTopLeftVerticalGalleryItem = New ChartLegendInsideTopLeftVerticalGalleryItem()
        Dim ChartLegendInsideTopCenterVerticalGalleryItem1 As ChartLegendInsideTopCenterVerticalGalleryItem = New ChartLegendInsideTopCenterVerticalGalleryItem()
        Dim ChartLegendInsideTopRightVerticalGalleryItem1 As ChartLegendInsideTopRightVerticalGalleryItem = New ChartLegendInsideTopRightVerticalGalleryItem()
        Dim ChartLegendInsideBottomLeftVerticalGalleryItem1 As ChartLegendInsideBottomLeftVerticalGalleryItem = New ChartLegendInsideBottomLeftVerticalGalleryItem()
        Dim ChartLegendInsideBottomCenterVerticalGalleryItem1 As ChartLegendInsideBottomCenterVerticalGalleryItem = New ChartLegendInsideBottomCenterVerticalGalleryItem()
        Dim ChartLegendInsideBottomRightVerticalGalleryItem1 As ChartLegendInsideBottomRightVerticalGalleryItem = New ChartLegendInsideBottomRightVerticalGalleryItem()
        Dim ChartOutsideHorizontalLegendGalleryGroup1 As ChartOutsideHorizontalLegendGalleryGroup = New ChartOutsideHorizontalLegendGalleryGroup()
        Dim ChartLegendOutsideTopLeftHorizontalGalleryItem1 As ChartLegendOutsideTopLeftHorizontalGalleryItem = New ChartLegendOutsideTopLeftHorizontalGalleryItem()
        Dim ChartLegendOutsideTopCenterHorizontalGalleryItem1 As ChartLegendOutsideTopCenterHorizontalGalleryItem = New ChartLegendOutsideTopCenterHorizontalGalleryItem()
        Dim ChartLegendOutsideTopRightHorizontalGalleryItem1 As ChartLegendOutsideTopRightHorizontalGalleryItem = New ChartLegendOutsideTopRightHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomLeftHorizontalGalleryItem1 As ChartLegendOutsideBottomLeftHorizontalGalleryItem = New ChartLegendOutsideBottomLeftHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomCenterHorizontalGalleryItem1 As ChartLegendOutsideBottomCenterHorizontalGalleryItem = New ChartLegendOutsideBottomCenterHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomRightHorizontalGalleryItem1 As ChartLegendOutsideBottomRightHorizontalGalleryItem = New ChartLegendOutsideBottomRightHorizontalGalleryItem()
        Dim ChartOutsideVerticalLegendGalleryGroup1 As ChartOutsideVerticalLegendGalleryGroup = New ChartOutsideVerticalLegendGalleryGroup()
        Dim ChartLegendOutsideTopLeftVerticalGalleryItem1 As ChartLegendOutsideTopLeftVerticalGalleryItem = New ChartLegendOutsideTopLeftVerticalGalleryItem()
        Dim ChartLegendOutsideTopRightVerticalGalleryItem1 As ChartLegendOutsideTopRightVerticalGalleryItem = New ChartLegendOutsideTopRightVerticalGalleryItem()
        Dim ChartLegendOutsideBottomLeftVerticalGalleryItem1 As ChartLegendOutsideBottomLeftVerticalGalleryItem = New ChartLegendOutsideBottomLeftVerticalGalleryItem()
        Dim ChartLegendOutsideBottomRightVerticalGalleryItem1 As ChartLegendOutsideBottomRightVerticalGalleryItem = New ChartLegendOutsideBottomRightVerticalGalleryItem()
        Dim ChartBarSeriesGalleryGroup1 As ChartBarSeriesGalleryGroup = New ChartBarSeriesGalleryGroup()
        Dim ChartBarSeriesGalleryItem1 As ChartBarSeriesGalleryItem = New ChartBarSeriesGalleryItem()
        Dim ChartStackedBarSeriesGalleryItem1 As ChartStackedBarSeriesGalleryItem = New ChartStackedBarSeriesGalleryItem()
        Dim ChartFullStackedBarSeriesGalleryItem1 As ChartFullStackedBarSeriesGalleryItem = New ChartFullStackedBarSeriesGalleryItem()
        Dim ChartPointLineSeriesGalleryGroup1 As ChartPointLineSeriesGalleryGroup = New ChartPointLineSeriesGalleryGroup()
        Dim ChartPointSeriesGalleryItem1 As ChartPointSeriesGalleryItem = New ChartPointSeriesGalleryItem()
        Dim ChartLineSeriesGalleryItem1 As ChartLineSeriesGalleryItem = New ChartLineSeriesGalleryItem()
        Dim ChartStackedLineSeriesGalleryItem1 As ChartStackedLineSeriesGalleryItem = New ChartStackedLineSeriesGalleryItem()
        Dim ChartFullStackedLineSeriesGalleryItem1 As ChartFullStackedLineSeriesGalleryItem = New ChartFullStackedLineSeriesGalleryItem()
        Dim ChartStepLineSeriesGalleryItem1 As ChartStepLineSeriesGalleryItem = New ChartStepLineSeriesGalleryItem()
        Dim ChartSplineSeriesGalleryItem1 As ChartSplineSeriesGalleryItem = New ChartSplineSeriesGalleryItem()
        Dim ChartAreaSeriesGalleryGroup1 As ChartAreaSeriesGalleryGroup = New ChartAreaSeriesGalleryGroup()
        Dim ChartAreaSeriesGalleryItem1 As ChartAreaSeriesGalleryItem = New ChartAreaSeriesGalleryItem()
        Dim ChartStackedAreaSeriesGalleryItem1 As ChartStackedAreaSeriesGalleryItem = New ChartStackedAreaSeriesGalleryItem()
        Dim ChartFullStackedAreaSeriesGalleryItem1 As ChartFullStackedAreaSeriesGalleryItem = New ChartFullStackedAreaSeriesGalleryItem()
        Dim ChartStepAreaSeriesGalleryItem1 As ChartStepAreaSeriesGalleryItem = New ChartStepAreaSeriesGalleryItem()
        Dim ChartSplineAreaSeriesGalleryItem1 As ChartSplineAreaSeriesGalleryItem = New ChartSplineAreaSeriesGalleryItem()
        Dim ChartStackedSplineAreaSeriesGalleryItem1 As ChartStackedSplineAreaSeriesGalleryItem = New ChartStackedSplineAreaSeriesGalleryItem()
        Dim ChartFullStackedSplineAreaSeriesGalleryItem1 As ChartFullStackedSplineAreaSeriesGalleryItem = New ChartFullStackedSplineAreaSeriesGalleryItem()
        Dim ChartRangeSeriesGalleryGroup1 As ChartRangeSeriesGalleryGroup = New ChartRangeSeriesGalleryGroup()
        Dim ChartSideBySideRangeBarSeriesGalleryItem1 As ChartSideBySideRangeBarSeriesGalleryItem = New ChartSideBySideRangeBarSeriesGalleryItem()
        Dim ChartRangeAreaSeriesGalleryItem1 As ChartRangeAreaSeriesGalleryItem = New ChartRangeAreaSeriesGalleryItem()
        Dim ChartBubbleSeriesGalleryGroup1 As ChartBubbleSeriesGalleryGroup = New ChartBubbleSeriesGalleryGroup()
        Dim ChartWeightedSeriesGalleryItem1 As ChartWeightedSeriesGalleryItem = New ChartWeightedSeriesGalleryItem()
        Dim ChartFinancialSeriesGalleryGroup1 As ChartFinancialSeriesGalleryGroup = New ChartFinancialSeriesGalleryGroup()
        Dim ChartHighLowCloseSeriesGalleryItem1 As ChartHighLowCloseSeriesGalleryItem = New ChartHighLowCloseSeriesGalleryItem()
        Dim ChartCandleStickSeriesGalleryItem1 As ChartCandleStickSeriesGalleryItem = New ChartCandleStickSeriesGalleryItem()
        Dim ChartStockSeriesGalleryItem1 As ChartStockSeriesGalleryItem = New ChartStockSeriesGalleryItem()
        Dim ChartInsideHorizontalLegendGalleryGroup2 As ChartInsideHorizontalLegendGalleryGroup = New ChartInsideHorizontalLegendGalleryGroup()
        Dim ChartLegendInsideTopLeftHorizontalGalleryItem2 As ChartLegendInsideTopLeftHorizontalGalleryItem = New ChartLegendInsideTopLeftHorizontalGalleryItem()
        Dim ChartLegendInsideTopCenterHorizontalGalleryItem2 As ChartLegendInsideTopCenterHorizontalGalleryItem = New ChartLegendInsideTopCenterHorizontalGalleryItem()
        Dim ChartLegendInsideTopRightHorizontalGalleryItem2 As ChartLegendInsideTopRightHorizontalGalleryItem = New ChartLegendInsideTopRightHorizontalGalleryItem()
        Dim ChartLegendInsideBottomLeftHorizontalGalleryItem2 As ChartLegendInsideBottomLeftHorizontalGalleryItem = New ChartLegendInsideBottomLeftHorizontalGalleryItem()
        Dim ChartLegendInsideBottomCenterHorizontalGalleryItem2 As ChartLegendInsideBottomCenterHorizontalGalleryItem = New ChartLegendInsideBottomCenterHorizontalGalleryItem()
        Dim ChartLegendInsideBottomRightHorizontalGalleryItem2 As ChartLegendInsideBottomRightHorizontalGalleryItem = New ChartLegendInsideBottomRightHorizontalGalleryItem()
        Dim ChartInsideVerticalLegendGalleryGroup2 As ChartInsideVerticalLegendGalleryGroup = New ChartInsideVerticalLegendGalleryGroup()
        Dim ChartLegendInsideTopLeftVerticalGalleryItem2 As ChartLegendInsideTopLeftVerticalGalleryItem = New ChartLegendInsideTopLeftVerticalGalleryItem()
        Dim ChartLegendInsideTopCenterVerticalGalleryItem2 As ChartLegendInsideTopCenterVerticalGalleryItem = New ChartLegendInsideTopCenterVerticalGalleryItem()
        Dim ChartLegendInsideTopRightVerticalGalleryItem2 As ChartLegendInsideTopRightVerticalGalleryItem = New ChartLegendInsideTopRightVerticalGalleryItem()
        Dim ChartLegendInsideBottomLeftVerticalGalleryItem2 As ChartLegendInsideBottomLeftVerticalGalleryItem = New ChartLegendInsideBottomLeftVerticalGalleryItem()
        Dim ChartLegendInsideBottomCenterVerticalGalleryItem2 As ChartLegendInsideBottomCenterVerticalGalleryItem = New ChartLegendInsideBottomCenterVerticalGalleryItem()
        Dim ChartLegendInsideBottomRightVerticalGalleryItem2 As ChartLegendInsideBottomRightVerticalGalleryItem = New ChartLegendInsideBottomRightVerticalGalleryItem()
        Dim ChartOutsideHorizontalLegendGalleryGroup2 As ChartOutsideHorizontalLegendGalleryGroup = New ChartOutsideHorizontalLegendGalleryGroup()
        Dim ChartLegendOutsideTopLeftHorizontalGalleryItem2 As ChartLegendOutsideTopLeftHorizontalGalleryItem = New ChartLegendOutsideTopLeftHorizontalGalleryItem()
        Dim ChartLegendOutsideTopCenterHorizontalGalleryItem2 As ChartLegendOutsideTopCenterHorizontalGalleryItem = New ChartLegendOutsideTopCenterHorizontalGalleryItem()
        Dim ChartLegendOutsideTopRightHorizontalGalleryItem2 As ChartLegendOutsideTopRightHorizontalGalleryItem = New ChartLegendOutsideTopRightHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomLeftHorizontalGalleryItem2 As ChartLegendOutsideBottomLeftHorizontalGalleryItem = New ChartLegendOutsideBottomLeftHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomCenterHorizontalGalleryItem2 As ChartLegendOutsideBottomCenterHorizontalGalleryItem = New ChartLegendOutsideBottomCenterHorizontalGalleryItem()
        Dim ChartLegendOutsideBottomRightHorizontalGalleryItem2 As ChartLegendOutsideBottomRightHorizontalGalleryItem = New ChartLegendOutsideBottomRightHorizontalGalleryItem()
        Dim ChartOutsideVerticalLegendGalleryGroup2 As ChartOutsideVerticalLegendGalleryGroup = New ChartOutsideVerticalLegendGalleryGroup()
        Dim ChartLegendOutsideTopLeftVerticalGalleryItem2 As ChartLegendOutsideTopLeftVerticalGalleryItem = New ChartLegendOutsideTopLeftVerticalGalleryItem()
        Dim ChartLegendOutsideTopRightVerticalGalleryItem2 As ChartLegendOutsideTopRightVerticalGalleryItem = New ChartLegendOutsideTopRightVerticalGalleryItem()
        Dim ChartLegendOutsideBottomLeftVerticalGalleryItem2 As ChartLegendOutsideBottomLeftVerticalGalleryItem = New ChartLegendOutsideBottomLeftVerticalGalleryItem()
        Dim ChartLegendOutsideBottomRightVerticalGalleryItem2 As ChartLegendOutsideBottomRightVerticalGalleryItem = New ChartLegendOutsideBottomRightVerticalGalleryItem()
        Dim RangePointLineSeriesGalleryGroup1 As RangePointLineSeriesGalleryGroup = New RangePointLineSeriesGalleryGroup()
        Dim RangeLineSeriesGalleryItem1 As RangeLineSeriesGalleryItem = New RangeLineSeriesGalleryItem()
        Dim RangeStackedLineSeriesGalleryItem1 As RangeStackedLineSeriesGalleryItem = New RangeStackedLineSeriesGalleryItem()
        Dim RangeFullStackedLineSeriesGalleryItem1 As RangeFullStackedLineSeriesGalleryItem = New RangeFullStackedLineSeriesGalleryItem()
        Dim RangeAreaSeriesGalleryGroup1 As RangeAreaSeriesGalleryGroup = New RangeAreaSeriesGalleryGroup()
        Dim RangeAreaSeriesGalleryItem1 As RangeAreaSeriesGalleryItem = New RangeAreaSeriesGalleryItem()
        Dim RangeStackedAreaSeriesGalleryItem1 As RangeStackedAreaSeriesGalleryItem = New RangeStackedAreaSeriesGalleryItem()
        Dim RangeFullStackedAreaSeriesGalleryItem1 As RangeFullStackedAreaSeriesGalleryItem = New RangeFullStackedAreaSeriesGalleryItem()
        Dim RangeBarSeriesGalleryGroup1 As RangeBarSeriesGalleryGroup = New RangeBarSeriesGalleryGroup()
        Dim RangeBarSeriesGalleryItem1 As RangeBarSeriesGalleryItem = New RangeBarSeriesGalleryItem()
        Dim RangeStackedBarSeriesGalleryItem1 As RangeStackedBarSeriesGalleryItem = New RangeStackedBarSeriesGalleryItem()
        Dim RangeFullStackedBarSeriesGalleryItem1 As RangeFullStackedBarSeriesGalleryItem = New RangeFullStackedBarSeriesGalleryItem()
        Dim MapVerticalLegendGalleryGroup1 As MapVerticalLegendGalleryGroup = New MapVerticalLegendGalleryGroup()
        Dim MapLegendTopLeftVerticalGalleryItem1 As MapLegendTopLeftVerticalGalleryItem = New MapLegendTopLeftVerticalGalleryItem()
        Dim MapLegendTopCenterVerticalGalleryItem1 As MapLegendTopCenterVerticalGalleryItem = New MapLegendTopCenterVerticalGalleryItem()
        Dim MapLegendTopRightVerticalGalleryItem1 As MapLegendTopRightVerticalGalleryItem = New MapLegendTopRightVerticalGalleryItem()
        Dim MapLegendBottomLeftVerticalGalleryItem1 As MapLegendBottomLeftVerticalGalleryItem = New MapLegendBottomLeftVerticalGalleryItem()
        Dim MapLegendBottomCenterVerticalGalleryItem1 As MapLegendBottomCenterVerticalGalleryItem = New MapLegendBottomCenterVerticalGalleryItem()
        Dim MapLegendBottomRightVerticalGalleryItem1 As MapLegendBottomRightVerticalGalleryItem = New MapLegendBottomRightVerticalGalleryItem()
        Dim MapHorizontalLegendGalleryGroup1 As MapHorizontalLegendGalleryGroup = New MapHorizontalLegendGalleryGroup()
        Dim MapLegendTopLeftHorizontalGalleryItem1 As MapLegendTopLeftHorizontalGalleryItem = New MapLegendTopLeftHorizontalGalleryItem()
        Dim MapLegendTopCenterHorizontalGalleryItem1 As MapLegendTopCenterHorizontalGalleryItem = New MapLegendTopCenterHorizontalGalleryItem()
        Dim MapLegendTopRightHorizontalGalleryItem1 As MapLegendTopRightHorizontalGalleryItem = New MapLegendTopRightHorizontalGalleryItem()
        Dim MapLegendBottomLeftHorizontalGalleryItem1 As MapLegendBottomLeftHorizontalGalleryItem = New MapLegendBottomLeftHorizontalGalleryItem()
        Dim MapLegendBottomCenterHorizontalGalleryItem1 As MapLegendBottomCenterHorizontalGalleryItem = New MapLegendBottomCenterHorizontalGalleryItem()
        Dim MapLegendBottomRightHorizontalGalleryItem1 As MapLegendBottomRightHorizontalGalleryItem = New MapLegendBottomRightHorizontalGalleryItem()
        Dim MapWeightedLegendGalleryGroup1 As MapWeightedLegendGalleryGroup = New MapWeightedLegendGalleryGroup()
        Dim MapWeightedLegendTopLeftGalleryItem1 As MapWeightedLegendTopLeftGalleryItem = New MapWeightedLegendTopLeftGalleryItem()
        Dim MapWeightedLegendTopCenterGalleryItem1 As MapWeightedLegendTopCenterGalleryItem = New MapWeightedLegendTopCenterGalleryItem()
        Dim MapWeightedLegendTopRightGalleryItem1 As MapWeightedLegendTopRightGalleryItem = New MapWeightedLegendTopRightGalleryItem()
        Dim MapWeightedLegendBottomLeftGalleryItem1 As MapWeightedLegendBottomLeftGalleryItem = New MapWeightedLegendBottomLeftGalleryItem()
        Dim MapWeightedLegendBottomCenterGalleryItem1 As MapWeightedLegendBottomCenterGalleryItem = New MapWeightedLegendBottomCenterGalleryItem()
        Dim MapWeightedLegendBottomRightGalleryItem1 As MapWeightedLegendBottomRightGalleryItem = New MapWeightedLegendBottomRightGalleryItem()
        '
        'PivotShowColumnGrandTotalsBarItem1
        '
        Me.PivotShowColumnGrandTotalsBarItem1.Id = 944
        Me.PivotShowColumnGrandTotalsBarItem1.Name = "PivotShowColumnGrandTotalsBarItem1"
        '
        'PivotShowRowGrandTotalsBarItem1
        '
        Me.PivotShowRowGrandTotalsBarItem1.Id = 945
        Me.PivotShowRowGrandTotalsBarItem1.Name = "PivotShowRowGrandTotalsBarItem1"
        '
        'PivotLayoutTypeBarItem1
        '
        Me.PivotLayoutTypeBarItem1.Id = 946
        Me.PivotLayoutTypeBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotLayoutTypeCompactBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotLayoutTypeTabularBarItem1)})
        Me.PivotLayoutTypeBarItem1.Name = "PivotLayoutTypeBarItem1"
        Me.PivotLayoutTypeBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'PivotLayoutTypeCompactBarItem1
        '
        Me.PivotLayoutTypeCompactBarItem1.Id = 947
        Me.PivotLayoutTypeCompactBarItem1.Name = "PivotLayoutTypeCompactBarItem1"
        '
        'PivotLayoutTypeTabularBarItem1
        '
        Me.PivotLayoutTypeTabularBarItem1.Id = 948
        Me.PivotLayoutTypeTabularBarItem1.Name = "PivotLayoutTypeTabularBarItem1"
        '
        'PivotRowTotalsPositionBarItem1
        '
        Me.PivotRowTotalsPositionBarItem1.Id = 949
        Me.PivotRowTotalsPositionBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotRowTotalsPositionTopBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotRowTotalsPositionBottomBarItem1)})
        Me.PivotRowTotalsPositionBarItem1.Name = "PivotRowTotalsPositionBarItem1"
        Me.PivotRowTotalsPositionBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'PivotRowTotalsPositionTopBarItem1
        '
        Me.PivotRowTotalsPositionTopBarItem1.Id = 950
        Me.PivotRowTotalsPositionTopBarItem1.Name = "PivotRowTotalsPositionTopBarItem1"
        '
        'PivotRowTotalsPositionBottomBarItem1
        '
        Me.PivotRowTotalsPositionBottomBarItem1.Id = 951
        Me.PivotRowTotalsPositionBottomBarItem1.Name = "PivotRowTotalsPositionBottomBarItem1"
        '
        'PivotColumnTotalsPositionBarItem1
        '
        Me.PivotColumnTotalsPositionBarItem1.Id = 952
        Me.PivotColumnTotalsPositionBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotColumnTotalsPositionNearBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotColumnTotalsPositionFarBarItem1)})
        Me.PivotColumnTotalsPositionBarItem1.Name = "PivotColumnTotalsPositionBarItem1"
        Me.PivotColumnTotalsPositionBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'PivotColumnTotalsPositionNearBarItem1
        '
        Me.PivotColumnTotalsPositionNearBarItem1.Id = 953
        Me.PivotColumnTotalsPositionNearBarItem1.Name = "PivotColumnTotalsPositionNearBarItem1"
        '
        'PivotColumnTotalsPositionFarBarItem1
        '
        Me.PivotColumnTotalsPositionFarBarItem1.Id = 954
        Me.PivotColumnTotalsPositionFarBarItem1.Name = "PivotColumnTotalsPositionFarBarItem1"
        '
        'PivotValuesPositionBarItem1
        '
        Me.PivotValuesPositionBarItem1.Id = 955
        Me.PivotValuesPositionBarItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.PivotValuesPositionColumnsBarItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.PivotValuesPositionRowsBarItem1)})
        Me.PivotValuesPositionBarItem1.Name = "PivotValuesPositionBarItem1"
        Me.PivotValuesPositionBarItem1.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionInMenu
        '
        'PivotValuesPositionColumnsBarItem1
        '
        Me.PivotValuesPositionColumnsBarItem1.Id = 956
        Me.PivotValuesPositionColumnsBarItem1.Name = "PivotValuesPositionColumnsBarItem1"
        '
        'PivotValuesPositionRowsBarItem1
        '
        Me.PivotValuesPositionRowsBarItem1.Id = 957
        Me.PivotValuesPositionRowsBarItem1.Name = "PivotValuesPositionRowsBarItem1"
        '
        'PivotResetLayoutOptionsBarItem1
        '
        Me.PivotResetLayoutOptionsBarItem1.Id = 958
        Me.PivotResetLayoutOptionsBarItem1.Name = "PivotResetLayoutOptionsBarItem1"
        '
        'IndicatorsSettingsBarItem1
        '
        Me.IndicatorsSettingsBarItem1.Id = 959
        Me.IndicatorsSettingsBarItem1.Name = "IndicatorsSettingsBarItem1"
        '
        'GalleryChartLegendPositionItem1
        '
        Me.GalleryChartLegendPositionItem1.Gallery.ColumnCount = 3
        ChartLegendInsideTopLeftHorizontalGalleryItem1.Caption = ""
        ChartLegendInsideTopCenterHorizontalGalleryItem1.Caption = ""
        ChartLegendInsideTopRightHorizontalGalleryItem1.Caption = ""
        ChartLegendInsideBottomLeftHorizontalGalleryItem1.Caption = ""
        ChartLegendInsideBottomCenterHorizontalGalleryItem1.Caption = ""
        ChartLegendInsideBottomRightHorizontalGalleryItem1.Caption = ""
        ChartInsideHorizontalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendInsideTopLeftHorizontalGalleryItem1, ChartLegendInsideTopCenterHorizontalGalleryItem1, ChartLegendInsideTopRightHorizontalGalleryItem1, ChartLegendInsideBottomLeftHorizontalGalleryItem1, ChartLegendInsideBottomCenterHorizontalGalleryItem1, ChartLegendInsideBottomRightHorizontalGalleryItem1})
        ChartLegendInsideTopLeftVerticalGalleryItem1.Caption = ""
        ChartLegendInsideTopCenterVerticalGalleryItem1.Caption = ""
        ChartLegendInsideTopRightVerticalGalleryItem1.Caption = ""
        ChartLegendInsideBottomLeftVerticalGalleryItem1.Caption = ""
        ChartLegendInsideBottomCenterVerticalGalleryItem1.Caption = ""
        ChartLegendInsideBottomRightVerticalGalleryItem1.Caption = ""
        ChartInsideVerticalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendInsideTopLeftVerticalGalleryItem1, ChartLegendInsideTopCenterVerticalGalleryItem1, ChartLegendInsideTopRightVerticalGalleryItem1, ChartLegendInsideBottomLeftVerticalGalleryItem1, ChartLegendInsideBottomCenterVerticalGalleryItem1, ChartLegendInsideBottomRightVerticalGalleryItem1})
        ChartLegendOutsideTopLeftHorizontalGalleryItem1.Caption = ""
        ChartLegendOutsideTopCenterHorizontalGalleryItem1.Caption = ""
        ChartLegendOutsideTopRightHorizontalGalleryItem1.Caption = ""
        ChartLegendOutsideBottomLeftHorizontalGalleryItem1.Caption = ""
        ChartLegendOutsideBottomCenterHorizontalGalleryItem1.Caption = ""
        ChartLegendOutsideBottomRightHorizontalGalleryItem1.Caption = ""
        ChartOutsideHorizontalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendOutsideTopLeftHorizontalGalleryItem1, ChartLegendOutsideTopCenterHorizontalGalleryItem1, ChartLegendOutsideTopRightHorizontalGalleryItem1, ChartLegendOutsideBottomLeftHorizontalGalleryItem1, ChartLegendOutsideBottomCenterHorizontalGalleryItem1, ChartLegendOutsideBottomRightHorizontalGalleryItem1})
        ChartLegendOutsideTopLeftVerticalGalleryItem1.Caption = ""
        ChartLegendOutsideTopRightVerticalGalleryItem1.Caption = ""
        ChartLegendOutsideBottomLeftVerticalGalleryItem1.Caption = ""
        ChartLegendOutsideBottomRightVerticalGalleryItem1.Caption = ""
        ChartOutsideVerticalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendOutsideTopLeftVerticalGalleryItem1, ChartLegendOutsideTopRightVerticalGalleryItem1, ChartLegendOutsideBottomLeftVerticalGalleryItem1, ChartLegendOutsideBottomRightVerticalGalleryItem1})
        Me.GalleryChartLegendPositionItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {ChartInsideHorizontalLegendGalleryGroup1, ChartInsideVerticalLegendGalleryGroup1, ChartOutsideHorizontalLegendGalleryGroup1, ChartOutsideVerticalLegendGalleryGroup1})
        Me.GalleryChartLegendPositionItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryChartLegendPositionItem1.Gallery.RowCount = 8
        Me.GalleryChartLegendPositionItem1.Id = 960
        Me.GalleryChartLegendPositionItem1.Name = "GalleryChartLegendPositionItem1"
        '
        'GalleryChartSeriesTypeItem1
        '
        ChartBarSeriesGalleryItem1.Caption = ""
        ChartStackedBarSeriesGalleryItem1.Caption = ""
        ChartFullStackedBarSeriesGalleryItem1.Caption = ""
        ChartBarSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartBarSeriesGalleryItem1, ChartStackedBarSeriesGalleryItem1, ChartFullStackedBarSeriesGalleryItem1})
        ChartPointSeriesGalleryItem1.Caption = ""
        ChartLineSeriesGalleryItem1.Caption = ""
        ChartStackedLineSeriesGalleryItem1.Caption = ""
        ChartFullStackedLineSeriesGalleryItem1.Caption = ""
        ChartStepLineSeriesGalleryItem1.Caption = ""
        ChartSplineSeriesGalleryItem1.Caption = ""
        ChartPointLineSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartPointSeriesGalleryItem1, ChartLineSeriesGalleryItem1, ChartStackedLineSeriesGalleryItem1, ChartFullStackedLineSeriesGalleryItem1, ChartStepLineSeriesGalleryItem1, ChartSplineSeriesGalleryItem1})
        ChartAreaSeriesGalleryItem1.Caption = ""
        ChartStackedAreaSeriesGalleryItem1.Caption = ""
        ChartFullStackedAreaSeriesGalleryItem1.Caption = ""
        ChartStepAreaSeriesGalleryItem1.Caption = ""
        ChartSplineAreaSeriesGalleryItem1.Caption = ""
        ChartStackedSplineAreaSeriesGalleryItem1.Caption = ""
        ChartFullStackedSplineAreaSeriesGalleryItem1.Caption = ""
        ChartAreaSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartAreaSeriesGalleryItem1, ChartStackedAreaSeriesGalleryItem1, ChartFullStackedAreaSeriesGalleryItem1, ChartStepAreaSeriesGalleryItem1, ChartSplineAreaSeriesGalleryItem1, ChartStackedSplineAreaSeriesGalleryItem1, ChartFullStackedSplineAreaSeriesGalleryItem1})
        ChartSideBySideRangeBarSeriesGalleryItem1.Caption = ""
        ChartRangeAreaSeriesGalleryItem1.Caption = ""
        ChartRangeSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartSideBySideRangeBarSeriesGalleryItem1, ChartRangeAreaSeriesGalleryItem1})
        ChartWeightedSeriesGalleryItem1.Caption = ""
        ChartBubbleSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartWeightedSeriesGalleryItem1})
        ChartHighLowCloseSeriesGalleryItem1.Caption = ""
        ChartCandleStickSeriesGalleryItem1.Caption = ""
        ChartStockSeriesGalleryItem1.Caption = ""
        ChartFinancialSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartHighLowCloseSeriesGalleryItem1, ChartCandleStickSeriesGalleryItem1, ChartStockSeriesGalleryItem1})
        Me.GalleryChartSeriesTypeItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {ChartBarSeriesGalleryGroup1, ChartPointLineSeriesGalleryGroup1, ChartAreaSeriesGalleryGroup1, ChartRangeSeriesGalleryGroup1, ChartBubbleSeriesGalleryGroup1, ChartFinancialSeriesGalleryGroup1})
        Me.GalleryChartSeriesTypeItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryChartSeriesTypeItem1.Gallery.RowCount = 8
        Me.GalleryChartSeriesTypeItem1.Id = 961
        Me.GalleryChartSeriesTypeItem1.Name = "GalleryChartSeriesTypeItem1"
        '
        'GalleryScatterChartLegendPositionItem1
        '
        Me.GalleryScatterChartLegendPositionItem1.Gallery.ColumnCount = 3
        ChartLegendInsideTopLeftHorizontalGalleryItem2.Caption = ""
        ChartLegendInsideTopCenterHorizontalGalleryItem2.Caption = ""
        ChartLegendInsideTopRightHorizontalGalleryItem2.Caption = ""
        ChartLegendInsideBottomLeftHorizontalGalleryItem2.Caption = ""
        ChartLegendInsideBottomCenterHorizontalGalleryItem2.Caption = ""
        ChartLegendInsideBottomRightHorizontalGalleryItem2.Caption = ""
        ChartInsideHorizontalLegendGalleryGroup2.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendInsideTopLeftHorizontalGalleryItem2, ChartLegendInsideTopCenterHorizontalGalleryItem2, ChartLegendInsideTopRightHorizontalGalleryItem2, ChartLegendInsideBottomLeftHorizontalGalleryItem2, ChartLegendInsideBottomCenterHorizontalGalleryItem2, ChartLegendInsideBottomRightHorizontalGalleryItem2})
        ChartLegendInsideTopLeftVerticalGalleryItem2.Caption = ""
        ChartLegendInsideTopCenterVerticalGalleryItem2.Caption = ""
        ChartLegendInsideTopRightVerticalGalleryItem2.Caption = ""
        ChartLegendInsideBottomLeftVerticalGalleryItem2.Caption = ""
        ChartLegendInsideBottomCenterVerticalGalleryItem2.Caption = ""
        ChartLegendInsideBottomRightVerticalGalleryItem2.Caption = ""
        ChartInsideVerticalLegendGalleryGroup2.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendInsideTopLeftVerticalGalleryItem2, ChartLegendInsideTopCenterVerticalGalleryItem2, ChartLegendInsideTopRightVerticalGalleryItem2, ChartLegendInsideBottomLeftVerticalGalleryItem2, ChartLegendInsideBottomCenterVerticalGalleryItem2, ChartLegendInsideBottomRightVerticalGalleryItem2})
        ChartLegendOutsideTopLeftHorizontalGalleryItem2.Caption = ""
        ChartLegendOutsideTopCenterHorizontalGalleryItem2.Caption = ""
        ChartLegendOutsideTopRightHorizontalGalleryItem2.Caption = ""
        ChartLegendOutsideBottomLeftHorizontalGalleryItem2.Caption = ""
        ChartLegendOutsideBottomCenterHorizontalGalleryItem2.Caption = ""
        ChartLegendOutsideBottomRightHorizontalGalleryItem2.Caption = ""
        ChartOutsideHorizontalLegendGalleryGroup2.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendOutsideTopLeftHorizontalGalleryItem2, ChartLegendOutsideTopCenterHorizontalGalleryItem2, ChartLegendOutsideTopRightHorizontalGalleryItem2, ChartLegendOutsideBottomLeftHorizontalGalleryItem2, ChartLegendOutsideBottomCenterHorizontalGalleryItem2, ChartLegendOutsideBottomRightHorizontalGalleryItem2})
        ChartLegendOutsideTopLeftVerticalGalleryItem2.Caption = ""
        ChartLegendOutsideTopRightVerticalGalleryItem2.Caption = ""
        ChartLegendOutsideBottomLeftVerticalGalleryItem2.Caption = ""
        ChartLegendOutsideBottomRightVerticalGalleryItem2.Caption = ""
        ChartOutsideVerticalLegendGalleryGroup2.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {ChartLegendOutsideTopLeftVerticalGalleryItem2, ChartLegendOutsideTopRightVerticalGalleryItem2, ChartLegendOutsideBottomLeftVerticalGalleryItem2, ChartLegendOutsideBottomRightVerticalGalleryItem2})
        Me.GalleryScatterChartLegendPositionItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {ChartInsideHorizontalLegendGalleryGroup2, ChartInsideVerticalLegendGalleryGroup2, ChartOutsideHorizontalLegendGalleryGroup2, ChartOutsideVerticalLegendGalleryGroup2})
        Me.GalleryScatterChartLegendPositionItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryScatterChartLegendPositionItem1.Gallery.RowCount = 8
        Me.GalleryScatterChartLegendPositionItem1.Id = 962
        Me.GalleryScatterChartLegendPositionItem1.Name = "GalleryScatterChartLegendPositionItem1"
        '
        'GalleryRangeFilterSeriesTypeItem1
        '
        Me.GalleryRangeFilterSeriesTypeItem1.Gallery.ColumnCount = 3
        RangeLineSeriesGalleryItem1.Caption = ""
        RangeStackedLineSeriesGalleryItem1.Caption = ""
        RangeFullStackedLineSeriesGalleryItem1.Caption = ""
        RangePointLineSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {RangeLineSeriesGalleryItem1, RangeStackedLineSeriesGalleryItem1, RangeFullStackedLineSeriesGalleryItem1})
        RangeAreaSeriesGalleryItem1.Caption = ""
        RangeStackedAreaSeriesGalleryItem1.Caption = ""
        RangeFullStackedAreaSeriesGalleryItem1.Caption = ""
        RangeAreaSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {RangeAreaSeriesGalleryItem1, RangeStackedAreaSeriesGalleryItem1, RangeFullStackedAreaSeriesGalleryItem1})
        RangeBarSeriesGalleryItem1.Caption = ""
        RangeStackedBarSeriesGalleryItem1.Caption = ""
        RangeFullStackedBarSeriesGalleryItem1.Caption = ""
        RangeBarSeriesGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {RangeBarSeriesGalleryItem1, RangeStackedBarSeriesGalleryItem1, RangeFullStackedBarSeriesGalleryItem1})
        Me.GalleryRangeFilterSeriesTypeItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {RangePointLineSeriesGalleryGroup1, RangeAreaSeriesGalleryGroup1, RangeBarSeriesGalleryGroup1})
        Me.GalleryRangeFilterSeriesTypeItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryRangeFilterSeriesTypeItem1.Id = 963
        Me.GalleryRangeFilterSeriesTypeItem1.Name = "GalleryRangeFilterSeriesTypeItem1"
        '
        'GalleryMapLegendPositionItem1
        '
        Me.GalleryMapLegendPositionItem1.Gallery.ColumnCount = 3
        MapLegendTopLeftVerticalGalleryItem1.Caption = ""
        MapLegendTopCenterVerticalGalleryItem1.Caption = ""
        MapLegendTopRightVerticalGalleryItem1.Caption = ""
        MapLegendBottomLeftVerticalGalleryItem1.Caption = ""
        MapLegendBottomCenterVerticalGalleryItem1.Caption = ""
        MapLegendBottomRightVerticalGalleryItem1.Caption = ""
        MapVerticalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {MapLegendTopLeftVerticalGalleryItem1, MapLegendTopCenterVerticalGalleryItem1, MapLegendTopRightVerticalGalleryItem1, MapLegendBottomLeftVerticalGalleryItem1, MapLegendBottomCenterVerticalGalleryItem1, MapLegendBottomRightVerticalGalleryItem1})
        MapLegendTopLeftHorizontalGalleryItem1.Caption = ""
        MapLegendTopCenterHorizontalGalleryItem1.Caption = ""
        MapLegendTopRightHorizontalGalleryItem1.Caption = ""
        MapLegendBottomLeftHorizontalGalleryItem1.Caption = ""
        MapLegendBottomCenterHorizontalGalleryItem1.Caption = ""
        MapLegendBottomRightHorizontalGalleryItem1.Caption = ""
        MapHorizontalLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {MapLegendTopLeftHorizontalGalleryItem1, MapLegendTopCenterHorizontalGalleryItem1, MapLegendTopRightHorizontalGalleryItem1, MapLegendBottomLeftHorizontalGalleryItem1, MapLegendBottomCenterHorizontalGalleryItem1, MapLegendBottomRightHorizontalGalleryItem1})
        Me.GalleryMapLegendPositionItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {MapVerticalLegendGalleryGroup1, MapHorizontalLegendGalleryGroup1})
        Me.GalleryMapLegendPositionItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryMapLegendPositionItem1.Gallery.RowCount = 4
        Me.GalleryMapLegendPositionItem1.Id = 964
        Me.GalleryMapLegendPositionItem1.Name = "GalleryMapLegendPositionItem1"
        '
        'GalleryWeightedLegendPositionItem1
        '
        Me.GalleryWeightedLegendPositionItem1.Gallery.ColumnCount = 3
        MapWeightedLegendTopLeftGalleryItem1.Caption = ""
        MapWeightedLegendTopCenterGalleryItem1.Caption = ""
        MapWeightedLegendTopRightGalleryItem1.Caption = ""
        MapWeightedLegendBottomLeftGalleryItem1.Caption = ""
        MapWeightedLegendBottomCenterGalleryItem1.Caption = ""
        MapWeightedLegendBottomRightGalleryItem1.Caption = ""
        MapWeightedLegendGalleryGroup1.Items.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItem() {MapWeightedLegendTopLeftGalleryItem1, MapWeightedLegendTopCenterGalleryItem1, MapWeightedLegendTopRightGalleryItem1, MapWeightedLegendBottomLeftGalleryItem1, MapWeightedLegendBottomCenterGalleryItem1, MapWeightedLegendBottomRightGalleryItem1})
        Me.GalleryWeightedLegendPositionItem1.Gallery.Groups.AddRange(New DevExpress.XtraBars.Ribbon.GalleryItemGroup() {MapWeightedLegendGalleryGroup1})
        Me.GalleryWeightedLegendPositionItem1.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        Me.GalleryWeightedLegendPositionItem1.Gallery.RowCount = 2
        Me.GalleryWeightedLegendPositionItem1.Id = 965
        Me.GalleryWeightedLegendPositionItem1.Name = "GalleryWeightedLegendPositionItem1"
        '
        'ToggleTableCellsBottomLeftRotate90AlignmentItem1
        '
        Me.ToggleTableCellsBottomLeftRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomLeftRotate90AlignmentItem1.Id = 966
        Me.ToggleTableCellsBottomLeftRotate90AlignmentItem1.Name = "ToggleTableCellsBottomLeftRotate90AlignmentItem1"
        '
        'ToggleTableCellsBottomCenterRotate90AlignmentItem1
        '
        Me.ToggleTableCellsBottomCenterRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomCenterRotate90AlignmentItem1.Id = 967
        Me.ToggleTableCellsBottomCenterRotate90AlignmentItem1.Name = "ToggleTableCellsBottomCenterRotate90AlignmentItem1"
        '
        'ToggleTableCellsBottomRightRotate90AlignmentItem1
        '
        Me.ToggleTableCellsBottomRightRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomRightRotate90AlignmentItem1.Id = 968
        Me.ToggleTableCellsBottomRightRotate90AlignmentItem1.Name = "ToggleTableCellsBottomRightRotate90AlignmentItem1"
        '
        'ToggleTableCellsMiddleLeftRotate90AlignmentItem1
        '
        Me.ToggleTableCellsMiddleLeftRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleLeftRotate90AlignmentItem1.Id = 969
        Me.ToggleTableCellsMiddleLeftRotate90AlignmentItem1.Name = "ToggleTableCellsMiddleLeftRotate90AlignmentItem1"
        '
        'ToggleTableCellsMiddleCenterRotate90AlignmentItem1
        '
        Me.ToggleTableCellsMiddleCenterRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleCenterRotate90AlignmentItem1.Id = 970
        Me.ToggleTableCellsMiddleCenterRotate90AlignmentItem1.Name = "ToggleTableCellsMiddleCenterRotate90AlignmentItem1"
        '
        'ToggleTableCellsMiddleRightRotate90AlignmentItem1
        '
        Me.ToggleTableCellsMiddleRightRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleRightRotate90AlignmentItem1.Id = 971
        Me.ToggleTableCellsMiddleRightRotate90AlignmentItem1.Name = "ToggleTableCellsMiddleRightRotate90AlignmentItem1"
        '
        'ToggleTableCellsTopLeftRotate90AlignmentItem1
        '
        Me.ToggleTableCellsTopLeftRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopLeftRotate90AlignmentItem1.Id = 972
        Me.ToggleTableCellsTopLeftRotate90AlignmentItem1.Name = "ToggleTableCellsTopLeftRotate90AlignmentItem1"
        '
        'ToggleTableCellsTopCenterRotate90AlignmentItem1
        '
        Me.ToggleTableCellsTopCenterRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopCenterRotate90AlignmentItem1.Id = 973
        Me.ToggleTableCellsTopCenterRotate90AlignmentItem1.Name = "ToggleTableCellsTopCenterRotate90AlignmentItem1"
        '
        'ToggleTableCellsTopRightRotate90AlignmentItem1
        '
        Me.ToggleTableCellsTopRightRotate90AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopRightRotate90AlignmentItem1.Id = 974
        Me.ToggleTableCellsTopRightRotate90AlignmentItem1.Name = "ToggleTableCellsTopRightRotate90AlignmentItem1"
        '
        'ToggleTableCellsTopRightRotate270AlignmentItem1
        '
        Me.ToggleTableCellsTopRightRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopRightRotate270AlignmentItem1.Id = 975
        Me.ToggleTableCellsTopRightRotate270AlignmentItem1.Name = "ToggleTableCellsTopRightRotate270AlignmentItem1"
        '
        'ToggleTableCellsTopCenterRotate270AlignmentItem1
        '
        Me.ToggleTableCellsTopCenterRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopCenterRotate270AlignmentItem1.Id = 976
        Me.ToggleTableCellsTopCenterRotate270AlignmentItem1.Name = "ToggleTableCellsTopCenterRotate270AlignmentItem1"
        '
        'ToggleTableCellsTopLeftRotate270AlignmentItem1
        '
        Me.ToggleTableCellsTopLeftRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsTopLeftRotate270AlignmentItem1.Id = 977
        Me.ToggleTableCellsTopLeftRotate270AlignmentItem1.Name = "ToggleTableCellsTopLeftRotate270AlignmentItem1"
        '
        'ToggleTableCellsMiddleRightRotate270AlignmentItem1
        '
        Me.ToggleTableCellsMiddleRightRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleRightRotate270AlignmentItem1.Id = 978
        Me.ToggleTableCellsMiddleRightRotate270AlignmentItem1.Name = "ToggleTableCellsMiddleRightRotate270AlignmentItem1"
        '
        'ToggleTableCellsMiddleCenterRotate270AlignmentItem1
        '
        Me.ToggleTableCellsMiddleCenterRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleCenterRotate270AlignmentItem1.Id = 979
        Me.ToggleTableCellsMiddleCenterRotate270AlignmentItem1.Name = "ToggleTableCellsMiddleCenterRotate270AlignmentItem1"
        '
        'ToggleTableCellsMiddleLeftRotate270AlignmentItem1
        '
        Me.ToggleTableCellsMiddleLeftRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsMiddleLeftRotate270AlignmentItem1.Id = 980
        Me.ToggleTableCellsMiddleLeftRotate270AlignmentItem1.Name = "ToggleTableCellsMiddleLeftRotate270AlignmentItem1"
        '
        'ToggleTableCellsBottomRightRotate270AlignmentItem1
        '
        Me.ToggleTableCellsBottomRightRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomRightRotate270AlignmentItem1.Id = 981
        Me.ToggleTableCellsBottomRightRotate270AlignmentItem1.Name = "ToggleTableCellsBottomRightRotate270AlignmentItem1"
        '
        'ToggleTableCellsBottomCenterRotate270AlignmentItem1
        '
        Me.ToggleTableCellsBottomCenterRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomCenterRotate270AlignmentItem1.Id = 982
        Me.ToggleTableCellsBottomCenterRotate270AlignmentItem1.Name = "ToggleTableCellsBottomCenterRotate270AlignmentItem1"
        '
        'ToggleTableCellsBottomLeftRotate270AlignmentItem1
        '
        Me.ToggleTableCellsBottomLeftRotate270AlignmentItem1.Enabled = False
        Me.ToggleTableCellsBottomLeftRotate270AlignmentItem1.Id = 983
        Me.ToggleTableCellsBottomLeftRotate270AlignmentItem1.Name = "ToggleTableCellsBottomLeftRotate270AlignmentItem1"
        '
        'ChangeTableCellsHorizontalTextDirectionItem1
        '
        Me.ChangeTableCellsHorizontalTextDirectionItem1.Enabled = False
        Me.ChangeTableCellsHorizontalTextDirectionItem1.Id = 984
        Me.ChangeTableCellsHorizontalTextDirectionItem1.Name = "ChangeTableCellsHorizontalTextDirectionItem1"
        '
        'ChangeTableCellsVerticalTextDirectionItem1
        '
        Me.ChangeTableCellsVerticalTextDirectionItem1.Enabled = False
        Me.ChangeTableCellsVerticalTextDirectionItem1.Id = 985
        Me.ChangeTableCellsVerticalTextDirectionItem1.Name = "ChangeTableCellsVerticalTextDirectionItem1"
        '
        'ChangeTableCellsRotateAll90TextDirectionItem1
        '
        Me.ChangeTableCellsRotateAll90TextDirectionItem1.Enabled = False
        Me.ChangeTableCellsRotateAll90TextDirectionItem1.Id = 986
        Me.ChangeTableCellsRotateAll90TextDirectionItem1.Name = "ChangeTableCellsRotateAll90TextDirectionItem1"
        '
        'ChangeTableCellsRotateAll270TextDirectionItem1
        '
        Me.ChangeTableCellsRotateAll270TextDirectionItem1.Enabled = False
        Me.ChangeTableCellsRotateAll270TextDirectionItem1.Id = 987
        Me.ChangeTableCellsRotateAll270TextDirectionItem1.Name = "ChangeTableCellsRotateAll270TextDirectionItem1"
        '
        'ChangeTableCellsRotateAsian270TextDirectionItem1
        '
        Me.ChangeTableCellsRotateAsian270TextDirectionItem1.Enabled = False
        Me.ChangeTableCellsRotateAsian270TextDirectionItem1.Id = 988
        Me.ChangeTableCellsRotateAsian270TextDirectionItem1.Name = "ChangeTableCellsRotateAsian270TextDirectionItem1"
        '
        'PivotToolsRibbonPageCategory1
        '
        Me.PivotToolsRibbonPageCategory1.Control = Me.DashboardDesigner1
        Me.PivotToolsRibbonPageCategory1.Name = "PivotToolsRibbonPageCategory1"
        Me.PivotToolsRibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.DataRibbonPage1, Me.DashboardItemDesignRibbonPage11})
        Me.PivotToolsRibbonPageCategory1.Visible = False
        '
        'DataRibbonPage1
        '
        Me.DataRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.FilteringRibbonPageGroup1, Me.InteractivitySettingsRibbonPageGroup1})
        Me.DataRibbonPage1.Name = "DataRibbonPage1"
        Me.DataRibbonPage1.Visible = False
        '
        'FilteringRibbonPageGroup1
        '
        Me.FilteringRibbonPageGroup1.AllowTextClipping = False
        Me.FilteringRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.FilteringRibbonPageGroup1.ItemLinks.Add(Me.EditFilterBarItem1)
        Me.FilteringRibbonPageGroup1.ItemLinks.Add(Me.ClearFilterBarItem1)
        Me.FilteringRibbonPageGroup1.ItemLinks.Add(Me.EditVisibleDataFilterBarItem1)
        Me.FilteringRibbonPageGroup1.Name = "FilteringRibbonPageGroup1"
        '
        'InteractivitySettingsRibbonPageGroup1
        '
        Me.InteractivitySettingsRibbonPageGroup1.AllowTextClipping = False
        Me.InteractivitySettingsRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.InteractivitySettingsRibbonPageGroup1.ItemLinks.Add(Me.IgnoreMasterFiltersBarItem1)
        Me.InteractivitySettingsRibbonPageGroup1.Name = "InteractivitySettingsRibbonPageGroup1"
        '
        'DashboardItemDesignRibbonPage11
        '
        Me.DashboardItemDesignRibbonPage11.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CommonItemDesignRibbonPageGroup11, Me.PivotInitialStateRibbonPageGroup1, Me.PivotLayoutRibbonPageGroup1})
        Me.DashboardItemDesignRibbonPage11.Name = "DashboardItemDesignRibbonPage11"
        Me.DashboardItemDesignRibbonPage11.Visible = False
        '
        'CommonItemDesignRibbonPageGroup11
        '
        Me.CommonItemDesignRibbonPageGroup11.AllowTextClipping = False
        Me.CommonItemDesignRibbonPageGroup11.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.CommonItemDesignRibbonPageGroup11.ItemLinks.Add(Me.ShowItemCaptionBarItem1)
        Me.CommonItemDesignRibbonPageGroup11.ItemLinks.Add(Me.EditItemNamesBarItem1)
        Me.CommonItemDesignRibbonPageGroup11.Name = "CommonItemDesignRibbonPageGroup11"
        '
        'PivotInitialStateRibbonPageGroup1
        '
        Me.PivotInitialStateRibbonPageGroup1.AllowTextClipping = False
        Me.PivotInitialStateRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PivotInitialStateRibbonPageGroup1.ItemLinks.Add(Me.PivotInitialStateBarItem1)
        Me.PivotInitialStateRibbonPageGroup1.Name = "PivotInitialStateRibbonPageGroup1"
        '
        'PivotLayoutRibbonPageGroup1
        '
        Me.PivotLayoutRibbonPageGroup1.AllowTextClipping = False
        Me.PivotLayoutRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotShowTotalsBarItem1)
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotShowGrandTotalsBarItem1)
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotLayoutTypeBarItem1)
        Me.PivotLayoutRibbonPageGroup1.ItemLinks.Add(Me.PivotRowTotalsPositionBarItem1)
    End Sub

End Class
