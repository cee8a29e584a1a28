Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
#Region "Variablen"

    Friend WithEvents SchedulerDataStorage1 As DevExpress.XtraScheduler.SchedulerDataStorage
    Friend WithEvents BtnNewASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCalendarOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupSchedulerJobs As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents TmrScheduler As Timer
    Friend WithEvents BtnOpenASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SimpleSeparator1 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents PropertyGridAll As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents LstSchedulerViews As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents RbnPageSchedulerJob As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents BtnAddView As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupSchedulerView As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LstExecutions As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents RbnPageGroupExecutions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnAddSchedulerExecutionWizard As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSaveASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SplitContainerASViewsExecutions As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents GroupControl3 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GroupControl4 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents BtnAddSchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCopySchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRemoveSchedulerExecution As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRemoveSchedulerView As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NbiGroupVisualize As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents NbiGroupFinishedReports As DevExpress.XtraNavBar.NavBarGroup
    Friend WithEvents LblASInfo As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents TmrASDelay As Timer
    Friend WithEvents PopupMenuSchedulerView As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PopupMenuSchedulerExecution As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnInsights As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSchedulerJobHome As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NbiScheduleJob As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents SwitchToDayViewItem1 As DevExpress.XtraScheduler.UI.SwitchToDayViewItem
    Friend WithEvents SwitchToWorkWeekViewItem1 As DevExpress.XtraScheduler.UI.SwitchToWorkWeekViewItem
    Friend WithEvents SwitchToWeekViewItem1 As DevExpress.XtraScheduler.UI.SwitchToWeekViewItem
    Friend WithEvents SwitchToFullWeekViewItem1 As DevExpress.XtraScheduler.UI.SwitchToFullWeekViewItem
    Friend WithEvents SwitchToMonthViewItem1 As DevExpress.XtraScheduler.UI.SwitchToMonthViewItem
#End Region

End Class
