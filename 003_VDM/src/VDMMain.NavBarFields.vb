' Declares the control fields of the VDMMain ribbon form: ribbon buttons and static items, a
' timer, a splash-screen manager, a navigation bar with groups and items, and a navigation frame
' whose pages hold a grid, a list and labelled legend pictures. Each field is declared WithEvents,
' so methods of the class can bind its events with a Handles clause, and assigning a new instance
' to the field moves those bindings to it. No logic runs here, and every field stays Nothing until
' it is assigned.
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraSplashScreen

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents iSaveWithData As BarButtonItem
    Friend WithEvents txtAdvancedQueryEnabled As BarStaticItem
    Friend WithEvents rbnPageGroupRestAbort As Ribbon.RibbonPageGroup
    ''' <summary>
    ''' A System.Windows.Forms.Timer raises Tick on the UI thread, so its handlers can touch these
    ''' controls directly.
    ''' </summary>
    Friend WithEvents tmrSearch As System.Windows.Forms.Timer
    Friend WithEvents SplashScreenManager1 As SplashScreenManager
    Friend WithEvents btnAtUsername As BarButtonItem

    Friend WithEvents btnAtWorkstation As BarButtonItem

    Friend WithEvents btnAtDomain As BarButtonItem
    Friend WithEvents btnAtConnectionUsername As BarButtonItem

    Friend WithEvents btnAtDSN As BarButtonItem

    Friend WithEvents btnAtServerName As BarButtonItem

    Friend WithEvents btnAtDatabase As BarButtonItem

    ''' <summary>
    ''' NavBarItemVisualize comes from XtraBars.Navigation, unlike the XtraNavBar items below it, so
    ''' the two are separate control families.
    ''' </summary>
    Friend WithEvents NavBarItemVisualize As Navigation.NavigationBarItem
    Friend WithEvents btnVisualizeDesigner As BarButtonItem
    Friend WithEvents NavBarControlMain As NavBarControl
    Friend WithEvents nbiGroupStandard As NavBarGroup
    Friend WithEvents nbiTablesAndFields As NavBarItem
    Friend WithEvents nbiFSGS As NavBarItem
    Friend WithEvents nbiLinking As NavBarItem
    Friend WithEvents nbiAdvQuery As NavBarItem
    Friend WithEvents nbiGroupData As NavBarGroup
    Friend WithEvents nbiDetails As NavBarItem
    Friend WithEvents nbiSummary As NavBarItem
    Friend WithEvents nbiPivot As NavBarItem
    Friend WithEvents nbiTotals As NavBarItem
    Friend WithEvents nbiCharting As NavBarItem
    Friend WithEvents nbiGroupLegacy As NavBarGroup
    Friend WithEvents nbiAddOns As NavBarItem
    Friend WithEvents nbiFormulas As NavBarItem
    Friend WithEvents nbiGroupTools As NavBarGroup
    Friend WithEvents nbiNotes As NavBarItem
    ''' <summary>
    ''' A NavigationFrame shows one NavigationPage at a time, such as NavPageTablesAndFields or
    ''' NavPageLinking.
    ''' </summary>
    Friend WithEvents NavigationFrameMain As Navigation.NavigationFrame
    Friend WithEvents NavPageTablesAndFields As Navigation.NavigationPage
    Friend WithEvents splitContainerTablesFields As SplitContainerControl
    Friend WithEvents gridFormulas As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView4 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents TreeListColumn1 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents lstReportFields As DevExpress.XtraEditors.ImageListBoxControl
    Friend WithEvents NavPageFSGS As Navigation.NavigationPage
    Friend WithEvents NavPageLinking As Navigation.NavigationPage
    Friend WithEvents pnlLinkingLegend As PanelControl
    Friend WithEvents LabelControl49 As LabelControl
    Friend WithEvents LabelControl48 As LabelControl
    Friend WithEvents LabelControl47 As LabelControl
    Friend WithEvents LabelControl2 As LabelControl
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox4 As PictureBox
End Class
