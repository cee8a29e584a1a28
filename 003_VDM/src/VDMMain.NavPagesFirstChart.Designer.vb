Imports Microsoft.VisualBasic.CompilerServices
Imports DevExpress.XtraBars.Navigation
Imports System.ComponentModel.Design
Imports DevExpress.XtraVerticalGrid.Events
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnResetTables As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents NavPageDetails As NavigationPage
    Friend WithEvents NavPageSummary As NavigationPage
    Friend WithEvents dvgSummary As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView2 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents NavPagePivot As NavigationPage
    Friend WithEvents pvtDetails As DevExpress.XtraPivotGrid.PivotGridControl
    Friend WithEvents NavPageAdvChart As NavigationPage
    Friend WithEvents ChartControl1 As DevExpress.XtraCharts.ChartControl
    Friend WithEvents NavPageNotes As NavigationPage
    Friend WithEvents NavPageTotals As NavigationPage
    Friend WithEvents dvgSumDetail As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView3 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents NavPageAdvQuery As NavigationPage
    Friend WithEvents NavPageViewParameters As NavigationPage
    Friend WithEvents SplitContainterParameters As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents ViewParameterExampleGroup As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GroupControl5 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents splitContainerParameters As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents ViewParameterListbox As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents ParameterDescription As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents ParameterGrid As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents grpVDMVariableFilters As DevExpress.XtraEditors.GroupControl
    Friend WithEvents NavPageStandardChart As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents StandardChartSplit As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents tcCharting As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tabChart1 As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PanelControl6 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents grpChart1MarkerLines As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl9 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl8 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtChart1ML5 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtChart1ML4 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtChart1ML3 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtChart1ML2 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtChart1ML1 As DevExpress.XtraEditors.TextEdit
    Friend WithEvents grpChart1Options As DevExpress.XtraEditors.GroupControl
    Friend WithEvents chkShowTrend As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkChart1ShowLegend As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkChart1DateTime As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkShowAvg As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chk3D As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkSmartLabels As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkChart1BollingerBands As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkAnimate As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkSortByY As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents grpChart1Main As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl

End Class
