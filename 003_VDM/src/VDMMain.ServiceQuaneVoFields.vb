' Declares, for one part of the VDMMain ribbon form, Friend WithEvents references to DevExpress
' ribbon, navigation, property-grid, grid and editor controls, plus a WinForms PictureBox, with no
' logic of its own. Inheriting RibbonForm and implementing IAdvancedQueryAutocompleteHost apply to
' the whole class, so the interface members must be supplied by some part of VDMMain. Because
' every field is WithEvents, a procedure in the class that names one in a Handles clause is hooked
' when that field is assigned and unhooked when it is replaced or set to Nothing.
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost


    ''' <summary>
    ''' None of these fields is assigned in this part, so each stays Nothing until set elsewhere in
    ''' the class.
    ''' </summary>
    Friend WithEvents RbnPageGroupService As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents PanelControl11 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents NbiGlobalOptions As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NbiServiceOptions As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageGlobalSettings As DevExpress.XtraBars.Navigation.NavigationPage
    ''' <summary>
    ''' A PropertyGridControl edits whatever object sits in its SelectedObject; neither grid here is
    ''' given one.
    ''' </summary>
    Friend WithEvents PropertyGridGlobalSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents NavPageServiceSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PropertyGridServiceSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnCreateServiceOptions As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCreateGlobalOptions As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnStartService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnStopService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRestartService As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents XtraTabPage4 As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' GridServiceLogs comes with two view fields, but a GridControl shows only one main view at a
    ''' time.
    ''' </summary>
    Friend WithEvents GridServiceLogs As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView9 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView6 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents BtnCalendarDetail As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnExportTogether As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowUsers As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PictureBox5 As PictureBox
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnAddJSONFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnOpenWR As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents QuaneVoRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnPublishWR As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSaveWR As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnBatchConvertFR As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnWROpenCompleted As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnWRAppSettings As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The BarSubItem menus show only the buttons linked into them, and none are linked here.
    ''' </summary>
    Friend WithEvents BsbItemRanges As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnAtXQuarterYYearsAgo As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXQuarterYYearsOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BsbItemSingleValues As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnAtXQuarterYYearsAgoStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXQuarterYYearsAgoEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXQuarterYYearsOutStartDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXQuarterYYearsOutEndDate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAtXMonthsAgoStartDate As DevExpress.XtraBars.BarButtonItem


End Class
