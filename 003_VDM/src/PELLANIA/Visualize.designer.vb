Namespace PELLANIA
Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ContentArrangeInRowsBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangeInRowsBarItem
    Friend WithEvents ContentArrangementCountBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangementCountBarItem
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents GridHorizontalLinesBarItem1 As DevExpress.DashboardWin.Bars.GridHorizontalLinesBarItem
    Friend WithEvents GridVerticalLinesBarItem1 As DevExpress.DashboardWin.Bars.GridVerticalLinesBarItem
    Friend WithEvents GridBandedRowsBarItem1 As DevExpress.DashboardWin.Bars.GridBandedRowsBarItem
    Friend WithEvents GridMergeCellsBarItem1 As DevExpress.DashboardWin.Bars.GridMergeCellsBarItem
    Friend WithEvents GridColumnHeadersBarItem1 As DevExpress.DashboardWin.Bars.GridColumnHeadersBarItem
    Friend WithEvents GridWordWrapBarItem1 As DevExpress.DashboardWin.Bars.GridWordWrapBarItem
    Friend WithEvents GridAutoFitToContentsColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.GridAutoFitToContentsColumnWidthModeBarItem
    Friend WithEvents GridAutoFitToGridColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.GridAutoFitToGridColumnWidthModeBarItem
    Friend WithEvents ManualGridColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.ManualGridColumnWidthModeBarItem
    Friend WithEvents ChartRotateBarItem1 As DevExpress.DashboardWin.Bars.ChartRotateBarItem
    Friend WithEvents ChartXAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ChartXAxisSettingsBarItem
    Friend WithEvents ChartYAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ChartYAxisSettingsBarItem
    Friend WithEvents ScatterChartRotateBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartRotateBarItem
    Friend WithEvents ScatterChartXAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartXAxisSettingsBarItem
    Friend WithEvents ScatterChartYAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartYAxisSettingsBarItem
    Friend WithEvents ScatterChartPointLabelOptionsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartPointLabelOptionsBarItem
    Friend WithEvents ChartShowLegendBarItem1 As DevExpress.DashboardWin.Bars.ChartShowLegendBarItem
    Friend WithEvents ScatterChartShowLegendBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartShowLegendBarItem
    Friend WithEvents PieLabelsDataLabelsBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsBarItem
    Friend WithEvents PieLabelsDataLabelsNoneBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsNoneBarItem
    Friend WithEvents PieLabelsDataLabelArgumentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelArgumentBarItem
    Friend WithEvents PieLabelsDataLabelsValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsValueBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentAndValueBarItem
    Friend WithEvents PieLabelsDataLabelsPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsPercentBarItem
    Friend WithEvents PieLabelsDataLabelsValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsValueAndPercentBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentAndPercentBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentValueAndPercentBarItem
    Friend WithEvents PieTooltipsBarItem1 As DevExpress.DashboardWin.Bars.PieTooltipsBarItem
    Friend WithEvents PieLabelsTooltipsNoneBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsNoneBarItem
    Friend WithEvents PieLabelsTooltipsArgumentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsArgumentBarItem
    Friend WithEvents PieLabelsTooltipsValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsValueBarItem
    Friend WithEvents PieLabelsTooltipsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsArgumentAndValueBarItem
    Friend WithEvents PieLabelsTooltipsPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsPercentBarItem
    Friend WithEvents PieLabelsTooltipsValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsValueAndPercentBarItem
    Friend WithEvents PieLabelsTooltipsArgumentAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsArgumentAndPercentBarItem
    Friend WithEvents PieLabelsTooltipsArgumentValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsArgumentValueAndPercentBarItem
    Friend WithEvents PieStylePieBarItem1 As DevExpress.DashboardWin.Bars.PieStylePieBarItem
    Friend WithEvents PieStyleDonutBarItem1 As DevExpress.DashboardWin.Bars.PieStyleDonutBarItem
    Friend WithEvents PieShowCaptionsBarItem1 As DevExpress.DashboardWin.Bars.PieShowCaptionsBarItem
    Friend WithEvents GaugeStyleFullCircularBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleFullCircularBarItem
    Friend WithEvents GaugeStyleHalfCircularBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleHalfCircularBarItem
    Friend WithEvents GaugeStyleLeftQuarterCircularBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleLeftQuarterCircularBarItem
    Friend WithEvents GaugeStyleRightQuarterCircularBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleRightQuarterCircularBarItem
    Friend WithEvents GaugeStyleThreeForthCircularBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleThreeForthCircularBarItem
    Friend WithEvents GaugeStyleLinearHorizontalBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleLinearHorizontalBarItem
    Friend WithEvents GaugeStyleLinearVerticalBarItem1 As DevExpress.DashboardWin.Bars.GaugeStyleLinearVerticalBarItem
    Friend WithEvents GaugeShowCaptionsBarItem1 As DevExpress.DashboardWin.Bars.GaugeShowCaptionsBarItem
    Friend WithEvents ImageLoadBarItem1 As DevExpress.DashboardWin.Bars.ImageLoadBarItem
    Friend WithEvents ImageImportBarItem1 As DevExpress.DashboardWin.Bars.ImageImportBarItem
    Friend WithEvents ImageSizeModeClipBarItem1 As DevExpress.DashboardWin.Bars.ImageSizeModeClipBarItem
    Friend WithEvents ImageSizeModeStretchBarItem1 As DevExpress.DashboardWin.Bars.ImageSizeModeStretchBarItem
    Friend WithEvents ImageSizeModeSqueezeBarItem1 As DevExpress.DashboardWin.Bars.ImageSizeModeSqueezeBarItem
    Friend WithEvents ImageSizeModeZoomBarItem1 As DevExpress.DashboardWin.Bars.ImageSizeModeZoomBarItem
    Friend WithEvents ImageAlignmentTopLeftBarItem1 As DevExpress.DashboardWin.Bars.ImageAlignmentTopLeftBarItem
    Friend WithEvents ImageAlignmentCenterLeftBarItem1 As DevExpress.DashboardWin.Bars.ImageAlignmentCenterLeftBarItem

End Class
End Namespace
