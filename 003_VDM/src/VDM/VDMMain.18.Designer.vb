Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents EditOccurrenceUICommandItem1 As DevExpress.XtraScheduler.UI.EditOccurrenceUICommandItem
    Friend WithEvents EditSeriesUICommandItem1 As DevExpress.XtraScheduler.UI.EditSeriesUICommandItem
    Friend WithEvents DeleteAppointmentsItem1 As DevExpress.XtraScheduler.UI.DeleteAppointmentsItem
    Friend WithEvents DeleteOccurrenceItem1 As DevExpress.XtraScheduler.UI.DeleteOccurrenceItem
    Friend WithEvents DeleteSeriesItem1 As DevExpress.XtraScheduler.UI.DeleteSeriesItem
    Friend WithEvents SplitAppointmentItem1 As DevExpress.XtraScheduler.UI.SplitAppointmentItem
    Friend WithEvents ChangeAppointmentStatusItem1 As DevExpress.XtraScheduler.UI.ChangeAppointmentStatusItem
    Friend WithEvents ChangeAppointmentLabelItem1 As DevExpress.XtraScheduler.UI.ChangeAppointmentLabelItem
    Friend WithEvents ToggleRecurrenceItem1 As DevExpress.XtraScheduler.UI.ToggleRecurrenceItem
    Friend WithEvents ChangeAppointmentReminderItem1 As DevExpress.XtraScheduler.UI.ChangeAppointmentReminderItem
    Friend WithEvents RepositoryItemDuration1 As DevExpress.XtraScheduler.UI.RepositoryItemDuration
    Friend WithEvents ActionsRibbonPageGroup1 As DevExpress.XtraScheduler.UI.ActionsRibbonPageGroup
    Friend WithEvents OptionsRibbonPageGroup1 As DevExpress.XtraScheduler.UI.OptionsRibbonPageGroup
    Friend WithEvents NewAppointmentItem1 As DevExpress.XtraScheduler.UI.NewAppointmentItem
    Friend WithEvents NewRecurringAppointmentItem1 As DevExpress.XtraScheduler.UI.NewRecurringAppointmentItem
    Friend WithEvents NavigateViewBackwardItem1 As DevExpress.XtraScheduler.UI.NavigateViewBackwardItem
    Friend WithEvents NavigateViewForwardItem1 As DevExpress.XtraScheduler.UI.NavigateViewForwardItem
    Friend WithEvents GotoTodayItem1 As DevExpress.XtraScheduler.UI.GotoTodayItem
    Friend WithEvents ViewZoomInItem1 As DevExpress.XtraScheduler.UI.ViewZoomInItem
    Friend WithEvents ViewZoomOutItem1 As DevExpress.XtraScheduler.UI.ViewZoomOutItem
    Friend WithEvents GroupByNoneItem1 As DevExpress.XtraScheduler.UI.GroupByNoneItem
    Friend WithEvents GroupByDateItem1 As DevExpress.XtraScheduler.UI.GroupByDateItem
    Friend WithEvents GroupByResourceItem1 As DevExpress.XtraScheduler.UI.GroupByResourceItem
    Friend WithEvents AppointmentRibbonPageGroup1 As DevExpress.XtraScheduler.UI.AppointmentRibbonPageGroup
    Friend WithEvents NavigatorRibbonPageGroup1 As DevExpress.XtraScheduler.UI.NavigatorRibbonPageGroup
    Friend WithEvents CardView1 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents OfdView As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BarButtonItem3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditExecutionWizard As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSaveAsASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnBulkExecutionCreation As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddLegacyJobs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OFDLegacyASJobs As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BtnInstallASService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnUninstallASService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageASService As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupService As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents PanelControl11 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents NbiGlobalOptions As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NbiServiceOptions As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageGlobalSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PropertyGridGlobalSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents NavPageServiceSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PropertyGridServiceSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnCreateServiceOptions As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCreateGlobalOptions As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnStartService As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
