' Holds the form's component references for a ribbon form: a status bar, popup menus, print
' documents with their page-setup and print dialogs, an animation timer, a tray icon, navigation
' bar items, a dial gauge and ribbon bar items. Every field is declared WithEvents. Any method in
' the class with a Handles clause for one of these fields is attached when the field is assigned,
' and detached when the field is reassigned or set to Nothing. The fields are Friend, so other
' code in the same assembly can reach them.
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        Friend WithEvents RibbonStatusBar As Ribbon.RibbonStatusBar
        Friend WithEvents lstFilterMenuStrip As PopupMenu
        ''' <summary>
        ''' A Windows Forms timer raises Tick on the UI thread, so Tick handlers can update these
        ''' controls directly without marshalling.
        ''' </summary>
        Friend WithEvents tmrAnimation As System.Windows.Forms.Timer
        Friend WithEvents ContexMenuStripGraph As PopupMenu
        Friend WithEvents ContextMenuStripGroupBy As PopupMenu
        Friend WithEvents ContextMenuStripDVGSummary As PopupMenu
        Friend WithEvents PageSetupDialogDVGSummary As PageSetupDialog
        Friend WithEvents ContextMenuStripFilter As PopupMenu
        Friend WithEvents PrintDialogDVGReportResults As PrintDialog
        Friend WithEvents PageSetupDialogDVGReportResults As PageSetupDialog
        Friend WithEvents PrintDVGSummary As System.Drawing.Printing.PrintDocument
        Friend WithEvents PrintDialogDVGSummary As PrintDialog
        Friend WithEvents PrintdvgReportResults As System.Drawing.Printing.PrintDocument
        Friend WithEvents ContextMenuStripAdvancedFilter As PopupMenu
        Friend WithEvents ContextMenuStripAdvancedSearch As PopupMenu
        ''' <summary>
        ''' A NotifyIcon stays in the notification area until its Visible property is set to False
        ''' or it is disposed.
        ''' </summary>
        Friend WithEvents VDMNotifyIcon As NotifyIcon
        Friend WithEvents ContextMenuStripDVG As PopupMenu
        Friend WithEvents lstFilterEditMenu As PopupMenu
        Friend WithEvents PrintingMenuStrip As PopupMenu
        Friend WithEvents PivotMenuStrip As PopupMenu
        Friend WithEvents MainMenu As DevExpress.XtraBars.Ribbon.ApplicationMenu
        Friend WithEvents WorkspaceManager1 As DevExpress.Utils.WorkspaceManager
        Friend WithEvents NavBarMain As DevExpress.XtraBars.Navigation.OfficeNavigationBar
        Friend WithEvents NavBarItemView As DevExpress.XtraBars.Navigation.NavigationBarItem
        Friend WithEvents NavBarItemAutomation As DevExpress.XtraBars.Navigation.NavigationBarItem
        Friend WithEvents VDMGauge As DialGauge
        Friend WithEvents ContextMenuStripAddFormula As PopupMenu
        Friend WithEvents NavBtnASDelete As DevExpress.XtraBars.Navigation.NavButton
        Friend WithEvents NavBarItemFinishedReporting As DevExpress.XtraBars.Navigation.NavigationBarItem
        Friend WithEvents l As Ribbon.RibbonControl
        Friend WithEvents iSave As BarButtonItem
        Friend WithEvents iSaveAs As BarButtonItem
        ''' <summary>
        ''' A BarCheckItem keeps its own Checked state and toggles it on each click, so handlers
        ''' read the new value through Checked or CheckedChanged.
        ''' </summary>
        Friend WithEvents chkAutoSchedulerEnable As BarCheckItem
        Friend WithEvents SelfpayToolStripMenuItem As BarCheckItem
        Friend WithEvents InsuranceToolStripMenuItem As BarCheckItem
        Friend WithEvents BothToolStripMenuItem As BarCheckItem
        Friend WithEvents ValidateMasterDeskListToolStripMenuItem As BarButtonItem
    End Class
End Namespace
