Imports DevExpress

Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Friend WithEvents RibbonStatusBar As XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents lstFilterMenuStrip As XtraBars.PopupMenu
    Friend WithEvents tmrVDM As System.Windows.Forms.Timer
    Friend WithEvents tmrAnimation As System.Windows.Forms.Timer
    Friend WithEvents ContexMenuStripGraph As XtraBars.PopupMenu
    Friend WithEvents ContextMenuStripGroupBy As XtraBars.PopupMenu
    Friend WithEvents ContextMenuStripDVGSummary As XtraBars.PopupMenu
    Friend WithEvents PageSetupDialogDVGSummary As PageSetupDialog
    Friend WithEvents ContextMenuStripFilter As XtraBars.PopupMenu
    Friend WithEvents PrintDialogDVGReportResults As PrintDialog
    Friend WithEvents PageSetupDialogDVGReportResults As PageSetupDialog
    Friend WithEvents PrintDVGSummary As System.Drawing.Printing.PrintDocument
    Friend WithEvents PrintDialogDVGSummary As PrintDialog
    Friend WithEvents PrintdvgReportResults As System.Drawing.Printing.PrintDocument
    Friend WithEvents ContextMenuStripAdvancedFilter As XtraBars.PopupMenu
    Friend WithEvents ContextMenuStripAdvancedSearch As XtraBars.PopupMenu
    Friend WithEvents VDMNotifyIcon As NotifyIcon
    Friend WithEvents ContextMenuStripDVG As XtraBars.PopupMenu
    Friend WithEvents lstFilterEditMenu As XtraBars.PopupMenu
    Friend WithEvents PrintingMenuStrip As XtraBars.PopupMenu
    Friend WithEvents PivotMenuStrip As XtraBars.PopupMenu
    Friend WithEvents MainMenu As XtraBars.Ribbon.ApplicationMenu
    Friend WithEvents WorkspaceManager1 As DevExpress.Utils.WorkspaceManager
    Friend WithEvents NavBarMain As XtraBars.Navigation.OfficeNavigationBar
    Friend WithEvents NavBarItemView As XtraBars.Navigation.NavigationBarItem
    Friend WithEvents NavBarItemAutomation As XtraBars.Navigation.NavigationBarItem
    Friend WithEvents ContextMenuStripAddFormula As XtraBars.PopupMenu
    Friend WithEvents NavBtnASDelete As XtraBars.Navigation.NavButton
    Friend WithEvents NavBarItemFinishedReporting As XtraBars.Navigation.NavigationBarItem
    Friend WithEvents l As XtraBars.Ribbon.RibbonControl
    Friend WithEvents iOpen As XtraBars.BarButtonItem
    Friend WithEvents iSave As XtraBars.BarButtonItem
    Friend WithEvents iSaveAs As XtraBars.BarButtonItem
    Friend WithEvents RecentToolStripMenuItem As XtraBars.BarListItem
    Friend WithEvents ResetToolStripMenuItem As XtraBars.BarButtonItem
    Friend WithEvents btnAbortSearch As XtraBars.BarButtonItem
    Friend WithEvents chkAutoSchedulerEnable As XtraBars.BarCheckItem
    Friend WithEvents SelfpayToolStripMenuItem As XtraBars.BarCheckItem
    Friend WithEvents InsuranceToolStripMenuItem As XtraBars.BarCheckItem
    Friend WithEvents BothToolStripMenuItem As XtraBars.BarCheckItem
    Friend WithEvents ValidateMasterDeskListToolStripMenuItem As XtraBars.BarButtonItem
    Friend WithEvents chkClientSideGrouping As XtraBars.BarCheckItem
    Friend WithEvents chkClientSideSorting As XtraBars.BarCheckItem
    Friend WithEvents ImpliedANDToolStripMenuItem As XtraBars.BarCheckItem
    Friend WithEvents chkSelectDistinct As XtraBars.BarCheckItem
End Class
