Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents BtnAddDatabaseFileFixedWidth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddDatabaseFileTextTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LblNullValueText As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtNullValueText As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TemplateTypesSubMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnSaveTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFACSTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCustomTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCategoryCalendar As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents SVGCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnAddCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PopupMenu1 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PMCommandTables As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnRenameCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditCommandTableDescription As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteDatabase As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnImportCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnLoadSelection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavPageASSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents ASScheduler As DevExpress.XtraScheduler.SchedulerControl
    Friend WithEvents BtnNewASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCalendarOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupSchedulerJobs As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents TmrScheduler As Windows.Forms.Timer
    Friend WithEvents BtnOpenASJob As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SimpleSeparator1 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents PropertyGridAll As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents LstSchedulerViews As DevExpress.XtraEditors.CheckedListBoxControl
End Class
End Namespace
