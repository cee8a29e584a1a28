Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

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
    Friend WithEvents TmrASDelay As System.Windows.Forms.Timer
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
    Friend WithEvents SwitchToTimelineViewItem1 As DevExpress.XtraScheduler.UI.SwitchToTimelineViewItem
    Friend WithEvents SwitchToGanttViewItem1 As DevExpress.XtraScheduler.UI.SwitchToGanttViewItem
    Friend WithEvents SwitchToAgendaViewItem1 As DevExpress.XtraScheduler.UI.SwitchToAgendaViewItem
    Friend WithEvents SwitchTimeScalesItem1 As DevExpress.XtraScheduler.UI.SwitchTimeScalesItem
    Friend WithEvents ChangeScaleWidthItem1 As DevExpress.XtraScheduler.UI.ChangeScaleWidthItem
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents SwitchTimeScalesCaptionItem1 As DevExpress.XtraScheduler.UI.SwitchTimeScalesCaptionItem
    Friend WithEvents SwitchCompressWeekendItem1 As DevExpress.XtraScheduler.UI.SwitchCompressWeekendItem
    Friend WithEvents SwitchShowWorkTimeOnlyItem1 As DevExpress.XtraScheduler.UI.SwitchShowWorkTimeOnlyItem
    Friend WithEvents SwitchCellsAutoHeightItem1 As DevExpress.XtraScheduler.UI.SwitchCellsAutoHeightItem
    Friend WithEvents ChangeSnapToCellsUIItem1 As DevExpress.XtraScheduler.UI.ChangeSnapToCellsUIItem
    Friend WithEvents ActiveViewRibbonPageGroup1 As DevExpress.XtraScheduler.UI.ActiveViewRibbonPageGroup
    Friend WithEvents TimeScaleRibbonPageGroup1 As DevExpress.XtraScheduler.UI.TimeScaleRibbonPageGroup
    Friend WithEvents LayoutRibbonPageGroup1 As DevExpress.XtraScheduler.UI.LayoutRibbonPageGroup
    Friend WithEvents SchedulerBarController1 As DevExpress.XtraScheduler.UI.SchedulerBarController
    Friend WithEvents SplitterASViewsExecutionsParameters As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents EditAppointmentQueryItem1 As DevExpress.XtraScheduler.UI.EditAppointmentQueryItem
End Class
End Namespace
