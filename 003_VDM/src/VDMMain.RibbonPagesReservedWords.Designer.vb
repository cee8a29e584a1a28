Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents RepositoryItemTextEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents RepositoryItemComboBox2 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents RepositoryItemComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents RepositoryItemHyperLinkEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents RepositoryItemHyperLinkEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents rbnMapPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup4 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnMapSettings As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnReleaseNotes As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonGaugeOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents ribbonPageCharting As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents rbnPageGroupTooltip As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ribbonGaugeType As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnPageChartingOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnGroupChartingOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbnPageDetails As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents rbnGroupDetails As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnSearch As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarItemDashBoards As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents btnRemoveMasterJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ContextMenuStripMasterJob As DevExpress.XtraBars.PopupMenu
    Friend WithEvents btnFinishedReporting As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnMasterJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAutoScheduler As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarItemVDMOptions As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents rbnPageGroupRemoveFRandVis As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnAddReservedWord As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ContextMenuStripReservedWords As DevExpress.XtraBars.PopupMenu
    Friend WithEvents btnAddReservedWordBody As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ContextMenuStripAddReservedWordBody As DevExpress.XtraBars.PopupMenu
    Friend WithEvents SubMenuReservedWords As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnAtDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDaysAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDaysOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWeeksAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWeeksOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtThisMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastMonth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXMonthsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXMonthsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXYearsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXYearsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDayYMonthsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtXDayYMonthsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtLastDayofLastMonth As DevExpress.XtraBars.BarButtonItem

End Class
