Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    Friend WithEvents BtnAtXMonthsAgoEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXMonthsOutStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXMonthsOutEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXWeeksAgoStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXWeeksAgoEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXWeeksOutStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXWeeksOutEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PopupMenu2 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PopupMenu3 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PopupMenu4 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PopupMenu5 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAtXYearsAgoStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXYearsAgoEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PopupMenu6 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAtYearsOutStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXYearsOutEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PopupMenu7 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnImportCalendarFile1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavBarItemSchedulerSQL As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents NavPageSchedulerConnection As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents GroupControl6 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents txtServerSQLScheduler As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkSSLTLSScheduler As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl63 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnTestConnectionSQLScheduler As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents chkTrustedScheduler As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtPasswordSQLScheduler As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl53 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtPortSQLScheduler As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl54 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl58 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsernameSQLScheduler As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl56 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl55 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtDatabaseSQLScheduler As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnImportCalendar As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnClearAllAppointments As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageSchedulerTasks As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup3 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ChkEmbeddedCTs As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BtnDeleteFR As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteVisualize As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ChkRedactQuery As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BarSubDefinedFields As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChkTransposeDetail As DevExpress.XtraBars.BarCheckItem
End Class
