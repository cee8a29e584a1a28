Imports DevExpress.XtraEditors


Namespace VDM
    Partial Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        Friend WithEvents BtnStopService As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnRestartService As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents XtraTabPage4 As DevExpress.XtraTab.XtraTabPage
        Friend WithEvents GridServiceLogs As DevExpress.XtraGrid.GridControl
        Friend WithEvents GridView9 As DevExpress.XtraGrid.Views.Grid.GridView
        Friend WithEvents CardView6 As DevExpress.XtraGrid.Views.Card.CardView
        Friend WithEvents BtnCalendarDetail As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnExportTogether As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnShowUsers As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents PictureBox5 As PictureBox
        Friend WithEvents LabelControl16 As LabelControl
        Friend WithEvents BtnAddJSONFile As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnOpenWR As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents QuaneVoRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
        Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Friend WithEvents BtnPublishWR As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnSaveWR As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnWROpenCompleted As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnWRAppSettings As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BsbItemRanges As DevExpress.XtraBars.BarSubItem
        Friend WithEvents BtnAtXQuarterYYearsAgo As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXQuarterYYearsOut As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BsbItemSingleValues As DevExpress.XtraBars.BarSubItem
        Friend WithEvents BtnAtXQuarterYYearsAgoStartDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXQuarterYYearsAgoEndDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXQuarterYYearsOutStartDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXQuarterYYearsOutEndDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXMonthsAgoStartDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXMonthsAgoEndDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXMonthsOutStartDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXMonthsOutEndDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXWeeksAgoStartDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXWeeksAgoEndDate As DevExpress.XtraBars.BarButtonItem
        Friend WithEvents BtnAtXWeeksOutStartDate As DevExpress.XtraBars.BarButtonItem
    End Class
End Namespace
