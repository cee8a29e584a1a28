Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents SummaryOnlyViewToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents btnExportDetailsPDF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportDetailsHTML As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnExportDetailsCSV As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents UserGuideToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents iAbout As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RegisterVDMToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SupportToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CUCrosswalkToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AutoUpdateToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnShowAdvancedDetail As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ProgressBar1 As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
    Friend WithEvents tssRowCount As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssSummary As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssClientSideGrouping As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssClientSideSorting As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssASJobError As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents AddEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AddNotEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CreateLocalListToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsChangeColumnNameToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents HideColumnToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem2 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents DateOption5ToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryAddEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryAddNotEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryChangeColumnNameToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryDateOption5ToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryAlignCenterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents HideSummaryColumnToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem9 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem18 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GroupByMonthToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents GroupByQuarterToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents GroupByYearToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents RemoveGroupByToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InsertListToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InsertMasterDeskListMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents StandardFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SummaryToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
End Class
