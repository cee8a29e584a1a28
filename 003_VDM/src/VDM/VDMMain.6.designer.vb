Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraCharts.Wizard
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars.Ribbon


Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents nbiAddOns As NavBarItem
    Friend WithEvents nbiFormulas As NavBarItem
    Friend WithEvents nbiGroupTools As NavBarGroup
    Friend WithEvents nbiNotes As NavBarItem
    Friend WithEvents NavigationFrameMain As NavigationFrame
    Friend WithEvents NavPageTablesAndFields As NavigationPage
    Friend WithEvents splitContainerTablesFields As SplitContainerControl
    Friend WithEvents gridFormulas As GridControl
    Friend WithEvents GridView4 As GridView
    Friend WithEvents TreeListColumn1 As TreeListColumn
    Friend WithEvents NavPageFSGS As NavigationPage
    Friend WithEvents NavPageLinking As NavigationPage
    Friend WithEvents pnlLinkingLegend As PanelControl
    Friend WithEvents LabelControl49 As LabelControl
    Friend WithEvents LabelControl48 As LabelControl
    Friend WithEvents LabelControl47 As LabelControl
    Friend WithEvents LabelControl2 As LabelControl
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox4 As PictureBox
    Friend WithEvents btnResetTables As SimpleButton
    Friend WithEvents NavPageDetails As NavigationPage
    Friend WithEvents NavPageSummary As NavigationPage
    Friend WithEvents GridView2 As GridView
    Friend WithEvents NavPagePivot As NavigationPage
    Friend WithEvents pvtDetails As PivotGridControl
    Friend WithEvents NavPageAdvChart As NavigationPage
    Friend WithEvents ChartControl1 As ChartControl
    Friend WithEvents NavPageNotes As NavigationPage
    Friend WithEvents NavPageTotals As NavigationPage
    Friend WithEvents GridView3 As GridView
    Friend WithEvents NavPageAdvQuery As NavigationPage
    Friend WithEvents NavPageViewParameters As NavigationPage
    Friend WithEvents SplitContainterParameters As SplitContainerControl
    Friend WithEvents ViewParameterExampleGroup As GroupControl
    Friend WithEvents GroupControl5 As GroupControl
    Friend WithEvents splitContainerParameters As SplitContainerControl
    Friend WithEvents ViewParameterListbox As ListBoxControl
    Friend WithEvents ParameterDescription As PropertyDescriptionControl
    Friend WithEvents ParameterGrid As PropertyGridControl
    Friend WithEvents grpVDMVariableFilters As GroupControl

End Class
End Namespace
