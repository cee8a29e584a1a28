' The form's controls: each one that VDMMain's files declare is created here, given the name and caption its
' declaration gives, and placed in its page, group, tab or panel, so that every command can be reached.
Partial Class VDMMain

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.lstFilterMenuStrip = New DevExpress.XtraBars.PopupMenu()
        Me.tmrVDM = New System.Windows.Forms.Timer()
        Me.tmrAnimation = New System.Windows.Forms.Timer()
        Me.ContexMenuStripGraph = New DevExpress.XtraBars.PopupMenu()
        Me.ContextMenuStripGroupBy = New DevExpress.XtraBars.PopupMenu()
        Me.ContextMenuStripDVGSummary = New DevExpress.XtraBars.PopupMenu()
        Me.PageSetupDialogDVGSummary = New System.Windows.Forms.PageSetupDialog()
        Me.ContextMenuStripFilter = New DevExpress.XtraBars.PopupMenu()
        Me.PrintDialogDVGReportResults = New System.Windows.Forms.PrintDialog()
        Me.PageSetupDialogDVGReportResults = New System.Windows.Forms.PageSetupDialog()
        Me.PrintDVGSummary = New System.Drawing.Printing.PrintDocument()
        Me.PrintDialogDVGSummary = New System.Windows.Forms.PrintDialog()
        Me.PrintdvgReportResults = New System.Drawing.Printing.PrintDocument()
        Me.ContextMenuStripAdvancedFilter = New DevExpress.XtraBars.PopupMenu()
        Me.ContextMenuStripAdvancedSearch = New DevExpress.XtraBars.PopupMenu()
        Me.VDMNotifyIcon = New System.Windows.Forms.NotifyIcon()
        Me.ContextMenuStripDVG = New DevExpress.XtraBars.PopupMenu()
        Me.lstFilterEditMenu = New DevExpress.XtraBars.PopupMenu()
        Me.PrintingMenuStrip = New DevExpress.XtraBars.PopupMenu()
        Me.PivotMenuStrip = New DevExpress.XtraBars.PopupMenu()
        Me.MainMenu = New DevExpress.XtraBars.Ribbon.ApplicationMenu()
        Me.WorkspaceManager1 = New DevExpress.Utils.WorkspaceManager()
        Me.NavBarMain = New DevExpress.XtraBars.Navigation.OfficeNavigationBar()
        Me.NavBarItemView = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.NavBarItemAutomation = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.ContextMenuStripAddFormula = New DevExpress.XtraBars.PopupMenu()
        Me.NavBtnASDelete = New DevExpress.XtraBars.Navigation.NavButton()
        Me.NavBarItemFinishedReporting = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.l = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.iOpen = New DevExpress.XtraBars.BarButtonItem()
        Me.iSave = New DevExpress.XtraBars.BarButtonItem()
        Me.iSaveAs = New DevExpress.XtraBars.BarButtonItem()
        Me.RecentToolStripMenuItem = New DevExpress.XtraBars.BarListItem()
        Me.ResetToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAbortSearch = New DevExpress.XtraBars.BarButtonItem()
        Me.chkAutoSchedulerEnable = New DevExpress.XtraBars.BarCheckItem()
        Me.SelfpayToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.InsuranceToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.BothToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.ValidateMasterDeskListToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.chkClientSideGrouping = New DevExpress.XtraBars.BarCheckItem()
        Me.chkClientSideSorting = New DevExpress.XtraBars.BarCheckItem()
        Me.ImpliedANDToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.chkSelectDistinct = New DevExpress.XtraBars.BarCheckItem()
        Me.SummaryOnlyViewToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.btnExportDetailsPDF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportDetailsHTML = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportDetailsCSV = New DevExpress.XtraBars.BarButtonItem()
        Me.UserGuideToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.iAbout = New DevExpress.XtraBars.BarButtonItem()
        Me.RegisterVDMToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SupportToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.CUCrosswalkToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.AutoUpdateToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.btnShowAdvancedDetail = New DevExpress.XtraBars.BarButtonItem()
        Me.ProgressBar1 = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar()
        Me.tssRowCount = New DevExpress.XtraBars.BarStaticItem()
        Me.tssSummary = New DevExpress.XtraBars.BarStaticItem()
        Me.tssClientSideGrouping = New DevExpress.XtraBars.BarStaticItem()
        Me.tssClientSideSorting = New DevExpress.XtraBars.BarStaticItem()
        Me.tssASJobError = New DevExpress.XtraBars.BarStaticItem()
        Me.AddEqualSpeedFilterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.AddNotEqualSpeedFilterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.CreateLocalListToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.DetailsChangeColumnNameToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.HideColumnToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.BarSubItem2 = New DevExpress.XtraBars.BarSubItem()
        Me.DateOption5ToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryAddEqualSpeedFilterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryAddNotEqualSpeedFilterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryChangeColumnNameToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryDateOption5ToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryAlignCenterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.HideSummaryColumnToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.BarSubItem9 = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubItem18 = New DevExpress.XtraBars.BarSubItem()
        Me.GroupByMonthToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.GroupByQuarterToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.GroupByYearToolStripMenuItem = New DevExpress.XtraBars.BarCheckItem()
        Me.RemoveGroupByToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.InsertListToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.InsertMasterDeskListMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.StandardFilterToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.DetailsToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryToolStripMenuItem = New DevExpress.XtraBars.BarButtonItem()
        Me.iSaveWithData = New DevExpress.XtraBars.BarButtonItem()
        Me.txtAdvancedQueryEnabled = New DevExpress.XtraBars.BarStaticItem()
        Me.rbnPageGroupRestAbort = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.tmrSearch = New System.Windows.Forms.Timer()
        Me.SplashScreenManager1 = New DevExpress.XtraSplashScreen.SplashScreenManager()
        Me.btnAtUsername = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtWorkstation = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtDomain = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtConnectionUsername = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtDSN = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtServerName = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtDatabase = New DevExpress.XtraBars.BarButtonItem()
        Me.NavBarItemVisualize = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.btnVisualizeDesigner = New DevExpress.XtraBars.BarButtonItem()
        Me.NavBarControlMain = New DevExpress.XtraNavBar.NavBarControl()
        Me.nbiGroupStandard = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiTablesAndFields = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiFSGS = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiLinking = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiAdvQuery = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiGroupData = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiDetails = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiSummary = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiPivot = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiTotals = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiCharting = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiGroupLegacy = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiAddOns = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiFormulas = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiGroupTools = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiNotes = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavigationFrameMain = New DevExpress.XtraBars.Navigation.NavigationFrame()
        Me.NavPageTablesAndFields = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.splitContainerTablesFields = New DevExpress.XtraEditors.SplitContainerControl()
        Me.gridFormulas = New DevExpress.XtraGrid.GridControl()
        Me.GridView4 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.TreeListColumn1 = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.lstReportFields = New DevExpress.XtraEditors.ImageListBoxControl()
        Me.NavPageFSGS = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageLinking = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.pnlLinkingLegend = New DevExpress.XtraEditors.PanelControl()
        Me.LabelControl49 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl48 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl47 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.btnResetSize = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFilterGreaterThan = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFilterGreaterThanOrEqual = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFilterLessThan = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFilterLessThanOrEqual = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnFilterNotEqual = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFilterEqual = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEditFilter = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAdvancedFiltering = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAddColumnDetails = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportDetailsXLSX = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportDetailsXLS = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportDetailsRTF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryPDF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryHTML = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryCSV = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryXLSX = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryXLS = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportSummaryRTF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartXLSX = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartPDF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartHTML = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartImage = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartXLS = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportChartRTF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnMainPrintList = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPrintDetails = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPrintSummary = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPrintChart = New DevExpress.XtraBars.BarButtonItem()
        Me.menuDetailsExport = New DevExpress.XtraBars.BarSubItem()
        Me.menuSummaryExport = New DevExpress.XtraBars.BarSubItem()
        Me.menuPivotExport = New DevExpress.XtraBars.BarSubItem()
        Me.btnExportPivotPDF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportPivotHTML = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportPivotCSV = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuGridTextAlign = New DevExpress.XtraBars.BarSubItem()
        Me.BtnAlignLeft = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAlignRight = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuGridTime = New DevExpress.XtraBars.BarSubItem()
        Me.BtnTime1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnTime2 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnTime3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnText = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnNone = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuFormatColumnSummary = New DevExpress.XtraBars.BarSubItem()
        Me.MenuFormatColumnDetails = New DevExpress.XtraBars.BarSubItem()
        Me.BtnRenameGrid = New DevExpress.XtraBars.BarButtonItem()
        Me.lblSelectedGrid = New DevExpress.XtraBars.BarStaticItem()
        Me.BtnAlignCenter = New DevExpress.XtraBars.BarButtonItem()
        Me.nbiViewOfViews = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavPageViewOfViews = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.PnlVoVGrids = New DevExpress.XtraEditors.PanelControl()
        Me.PropertyGridDescView = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.PropertyGridView = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.PropertyGridDescVoV = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.PropertyGridVoV = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.BtnAddVoVView = New DevExpress.XtraEditors.SimpleButton()
        Me.PanelVoVs = New DevExpress.XtraEditors.PanelControl()
        Me.BtnClearVoVLinks = New DevExpress.XtraEditors.SimpleButton()
        Me.PropertyDescriptionSettings = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.PropertyGridSettings = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.ChkAlternateRowColors = New DevExpress.XtraBars.BarCheckItem()
        Me.CpEvenRows = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemColorPickEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit()
        Me.CpOddRows = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemColorPickEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit()
        Me.RbnPageGridRows = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnOpenConnection = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnNewConnection = New DevExpress.XtraBars.BarButtonItem()
        Me.DatabaseRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroupConnections = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnLoadAllConnections = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnSnapshot = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroupDataWarehouse = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnDisconnect = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAddFavorite = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportPivotXLSX = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportPivotXLS = New DevExpress.XtraBars.BarButtonItem()
        Me.btnExportPivotRTF = New DevExpress.XtraBars.BarButtonItem()
        Me.menuChartExport = New DevExpress.XtraBars.BarSubItem()
        Me.btnEditExpression = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAddColumnSummary = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEditExpressionSummary = New DevExpress.XtraBars.BarButtonItem()
        Me.chkEnableGroupFooterDetails = New DevExpress.XtraBars.BarCheckItem()
        Me.btnExportGauge = New DevExpress.XtraBars.BarButtonItem()
        Me.btnDecimalType = New DevExpress.XtraBars.BarButtonItem()
        Me.msExpressionDataType = New DevExpress.XtraBars.BarSubItem()
        Me.btnIntegerType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnBooleanType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnDateTimeType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnClearGridMemory = New DevExpress.XtraBars.BarButtonItem()
        Me.btnQuickAutoScheduleSetup = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRemoveUnboundColumn = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSummaryRemoveUnboundColumn = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuFormatColumnPivot = New DevExpress.XtraBars.BarSubItem()
        Me.btnPivotDateOption3 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotDateOption4 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotDateOption5 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotDateOption6 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotAlignOption1 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotAlignOption2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotSum = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotCount = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotAVG = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotMax = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotMIN = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPivotPreview = New DevExpress.XtraBars.BarButtonItem()
        Me.btnHidePivotFilter = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAddUnboundField = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEditFields = New DevExpress.XtraBars.BarButtonItem()
        Me.btnReloadFields = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEnableGroupFooterSummary = New DevExpress.XtraBars.BarCheckItem()
        Me.RbnPageGroupService = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.PanelControl11 = New DevExpress.XtraEditors.PanelControl()
        Me.NbiGlobalOptions = New DevExpress.XtraNavBar.NavBarItem()
        Me.NbiServiceOptions = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavPageGlobalSettings = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.PropertyGridGlobalSettings = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.NavPageServiceSettings = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.PropertyGridServiceSettings = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.BtnCreateServiceOptions = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnCreateGlobalOptions = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnStartService = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnStopService = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRestartService = New DevExpress.XtraBars.BarButtonItem()
        Me.XtraTabPage4 = New DevExpress.XtraTab.XtraTabPage()
        Me.GridServiceLogs = New DevExpress.XtraGrid.GridControl()
        Me.GridView9 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.CardView6 = New DevExpress.XtraGrid.Views.Card.CardView()
        Me.BtnCalendarDetail = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnExportTogether = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowUsers = New DevExpress.XtraBars.BarButtonItem()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.LabelControl16 = New DevExpress.XtraEditors.LabelControl()
        Me.BtnAddJSONFile = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnOpenWR = New DevExpress.XtraBars.BarButtonItem()
        Me.QuaneVoRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnPublishWR = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnSaveWR = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnBatchConvertFR = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnWROpenCompleted = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnWRAppSettings = New DevExpress.XtraBars.BarButtonItem()
        Me.BsbItemRanges = New DevExpress.XtraBars.BarSubItem()
        Me.BtnAtXQuarterYYearsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXQuarterYYearsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.BsbItemSingleValues = New DevExpress.XtraBars.BarSubItem()
        Me.BtnAtXQuarterYYearsAgoStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXQuarterYYearsAgoEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXQuarterYYearsOutStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXQuarterYYearsOutEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXMonthsAgoStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.chkUseSummaryTotals = New DevExpress.XtraBars.BarCheckItem()
        Me.btnEditGridExpressions = New DevExpress.XtraBars.BarButtonItem()
        Me.MainMenuHome = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuFile = New DevExpress.XtraBars.BarSubItem()
        Me.BarStaticItem1 = New DevExpress.XtraBars.BarStaticItem()
        Me.MainMenuRunQuery = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuAdvanced = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuAutoScheduler = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuOptions = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSystem = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuTablesOrViews = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuMMOptions = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuViewOptions = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuExportPrint = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubItem34 = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubItem35 = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubItemLegacyExport = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuHelp = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSkins = New DevExpress.XtraBars.BarSubItem()
        Me.btneditexpressiondatatype = New DevExpress.XtraBars.BarButtonItem()
        Me.SummaryMenuDataType = New DevExpress.XtraBars.BarSubItem()
        Me.btnSummaryDecimalType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSummaryIntegerType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSummaryBooleanType = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSummaryDateTimeType = New DevExpress.XtraBars.BarButtonItem()
        Me.tssMasterJobName = New DevExpress.XtraBars.BarStaticItem()
        Me.btnReleaseNotes = New DevExpress.XtraBars.BarButtonItem()
        Me.btnUpdateNow = New DevExpress.XtraBars.BarButtonItem()
        Me.chkExpandableExcelGroups = New DevExpress.XtraBars.BarCheckItem()
        Me.BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        Me.editItemArgument = New DevExpress.XtraBars.BarEditItem()
        Me.cmbArgument = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.editItemValue = New DevExpress.XtraBars.BarEditItem()
        Me.cmbValue = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.btnApplyToolTipFormat = New DevExpress.XtraBars.BarButtonItem()
        Me.editItemSeries = New DevExpress.XtraBars.BarEditItem()
        Me.cmbSeries = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.chkUseSummaryData = New DevExpress.XtraBars.BarCheckItem()
        Me.chkEmbedExpressions = New DevExpress.XtraBars.BarCheckItem()
        Me.categoryCharting = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.UpdateCategory = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.homeRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.fileRibbonPageGroup = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnExecuteView = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnCreate = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnAutoScheduler = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.rbnMMOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnGroupingOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnExport = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.ribbonPageExportNoPreview = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.ribbonPageExportPrint = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.helpRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.helpRibbonPageGroup = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RepositoryItemTextEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.cmbGaugeValues = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.TxtDatawarehouseDetailsTable = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.EditItemDatawarehouseSummaryConnection = New DevExpress.XtraBars.BarEditItem()
        Me.CmbDatawarehouseSummaryConnection = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.EditItemDatawarehouseSummaryTable = New DevExpress.XtraBars.BarEditItem()
        Me.TxtDatawarehouseSummaryTable = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.SvgImageCollection1 = New DevExpress.Utils.SvgImageCollection()
        Me.ChkTrustServerCertificateScheduler = New DevExpress.XtraEditors.CheckEdit()
        Me.ChkSQLEncryptConnectionScheduler = New DevExpress.XtraEditors.CheckEdit()
        Me.XtraScrollableControl1 = New DevExpress.XtraEditors.XtraScrollableControl()
        Me.XtraScrollableControl2 = New DevExpress.XtraEditors.XtraScrollableControl()
        Me.PanelControl14 = New DevExpress.XtraEditors.PanelControl()
        Me.lblEmailDesc = New DevExpress.XtraEditors.LabelControl()
        Me.btnSendTestEmail = New DevExpress.XtraEditors.SimpleButton()
        Me.txtProfileMailServer = New DevExpress.XtraEditors.TextEdit()
        Me.chkEmailProfileSSL = New DevExpress.XtraEditors.CheckEdit()
        Me.txtProfileMailServerPort = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl66 = New DevExpress.XtraEditors.LabelControl()
        Me.txtProfileMailServerUserName = New DevExpress.XtraEditors.TextEdit()
        Me.txtProfileRecipient = New DevExpress.XtraEditors.MemoEdit()
        Me.txtProfileMailServerPassword = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl65 = New DevExpress.XtraEditors.LabelControl()
        Me.lblFrom = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl64 = New DevExpress.XtraEditors.LabelControl()
        Me.txtProfileFrom = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl59 = New DevExpress.XtraEditors.LabelControl()
        Me.lblRecipient = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl57 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl60 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl67 = New DevExpress.XtraEditors.LabelControl()
        Me.RbnPageGroupMasterEmail = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnJobEmail = New DevExpress.XtraBars.BarButtonItem()
        Me.SplitContainerJobViewExecutionProperties = New DevExpress.XtraEditors.SplitContainerControl()
        Me.PropertyGridASJob = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.NavBarGroupBridgit = New DevExpress.XtraNavBar.NavBarGroup()
        Me.BtnOpenBridgit = New DevExpress.XtraBars.BarButtonItem()
        Me.NbiBridgitViewSettings = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavPageBridgitDetails = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.SplitContainerControlBridgitSettings = New DevExpress.XtraEditors.SplitContainerControl()
        Me.PropertyGridBridgit = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.PropertyDescriptionBridgit = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.RepositoryItemTextEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.RepositoryItemComboBox2 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemHyperLinkEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.RepositoryItemHyperLinkEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit()
        Me.rbnMapPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup4 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnMapSettings = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnReleaseNotes = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonGaugeOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.ribbonPageCharting = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.rbnPageGroupTooltip = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.ribbonGaugeType = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnPageChartingOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnGroupChartingOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.rbnPageDetails = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.rbnGroupDetails = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnSearch = New DevExpress.XtraBars.BarButtonItem()
        Me.NavBarItemDashBoards = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.btnRemoveMasterJob = New DevExpress.XtraBars.BarButtonItem()
        Me.ContextMenuStripMasterJob = New DevExpress.XtraBars.PopupMenu()
        Me.btnFinishedReporting = New DevExpress.XtraBars.BarButtonItem()
        Me.btnMasterJob = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAutoScheduler = New DevExpress.XtraBars.BarButtonItem()
        Me.NavBarItemVDMOptions = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.rbnPageGroupRemoveFRandVis = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnAddReservedWord = New DevExpress.XtraBars.BarButtonItem()
        Me.ContextMenuStripReservedWords = New DevExpress.XtraBars.PopupMenu()
        Me.btnAddReservedWordBody = New DevExpress.XtraBars.BarButtonItem()
        Me.ContextMenuStripAddReservedWordBody = New DevExpress.XtraBars.PopupMenu()
        Me.SubMenuReservedWords = New DevExpress.XtraBars.BarSubItem()
        Me.btnAtDate = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXDaysAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXDaysOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtWeeksAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtWeeksOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtThisMonth = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtLastMonth = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXMonthsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXMonthsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXYearsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXYearsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXDayYMonthsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtXDayYMonthsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtLastDayofLastMonth = New DevExpress.XtraBars.BarButtonItem()
        Me.linkingFieldFilterDebounceTimer = New System.Windows.Forms.Timer()
        Me.btnResetTables = New DevExpress.XtraEditors.SimpleButton()
        Me.NavPageDetails = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageSummary = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.dvgSummary = New DevExpress.XtraGrid.GridControl()
        Me.GridView2 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.NavPagePivot = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.pvtDetails = New DevExpress.XtraPivotGrid.PivotGridControl()
        Me.NavPageAdvChart = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.ChartControl1 = New DevExpress.XtraCharts.ChartControl()
        Me.NavPageNotes = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageTotals = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.dvgSumDetail = New DevExpress.XtraGrid.GridControl()
        Me.GridView3 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.NavPageAdvQuery = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageViewParameters = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.SplitContainterParameters = New DevExpress.XtraEditors.SplitContainerControl()
        Me.ViewParameterExampleGroup = New DevExpress.XtraEditors.GroupControl()
        Me.GroupControl5 = New DevExpress.XtraEditors.GroupControl()
        Me.splitContainerParameters = New DevExpress.XtraEditors.SplitContainerControl()
        Me.ViewParameterListbox = New DevExpress.XtraEditors.ListBoxControl()
        Me.ParameterDescription = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.ParameterGrid = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.grpVDMVariableFilters = New DevExpress.XtraEditors.GroupControl()
        Me.NavPageStandardChart = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.StandardChartSplit = New DevExpress.XtraEditors.SplitContainerControl()
        Me.tcCharting = New DevExpress.XtraTab.XtraTabControl()
        Me.tabChart1 = New DevExpress.XtraTab.XtraTabPage()
        Me.PanelControl6 = New DevExpress.XtraEditors.PanelControl()
        Me.grpChart1MarkerLines = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl15 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl14 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl13 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl12 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl11 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl10 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl9 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl8 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl7 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.txtChart1ML5 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart1ML4 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart1ML3 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart1ML2 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart1ML1 = New DevExpress.XtraEditors.TextEdit()
        Me.grpChart1Options = New DevExpress.XtraEditors.GroupControl()
        Me.chkShowTrend = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart1ShowLegend = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart1DateTime = New DevExpress.XtraEditors.CheckEdit()
        Me.chkShowAvg = New DevExpress.XtraEditors.CheckEdit()
        Me.chk3D = New DevExpress.XtraEditors.CheckEdit()
        Me.chkSmartLabels = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart1BollingerBands = New DevExpress.XtraEditors.CheckEdit()
        Me.chkAnimate = New DevExpress.XtraEditors.CheckEdit()
        Me.chkSortByY = New DevExpress.XtraEditors.CheckEdit()
        Me.grpChart1Main = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.Label1 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.btnRefreshChart1 = New DevExpress.XtraEditors.SimpleButton()
        Me.cmbChartOption2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbChartOption1 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbGraphValueType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbChartType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtChartTitle = New DevExpress.XtraEditors.TextEdit()
        Me.tabChart2 = New DevExpress.XtraTab.XtraTabPage()
        Me.PanelControl8 = New DevExpress.XtraEditors.PanelControl()
        Me.grpChart2MarkerLines = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl18 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl19 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl20 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl21 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl22 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl23 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl24 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl25 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl26 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl27 = New DevExpress.XtraEditors.LabelControl()
        Me.txtChart2ML5 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart2ML4 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart2ML3 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart2ML2 = New DevExpress.XtraEditors.TextEdit()
        Me.txtChart2ML1 = New DevExpress.XtraEditors.TextEdit()
        Me.grpChart2Options = New DevExpress.XtraEditors.GroupControl()
        Me.chkShowTrend2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart2ShowLegend = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart2DateTime = New DevExpress.XtraEditors.CheckEdit()
        Me.chkShowAvg2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chk3D2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkSmartLabels2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkChart2BollingerBands = New DevExpress.XtraEditors.CheckEdit()
        Me.chkAnimate2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkSortByY2 = New DevExpress.XtraEditors.CheckEdit()
        Me.grpChart2Main = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl28 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl29 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl30 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl31 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl32 = New DevExpress.XtraEditors.LabelControl()
        Me.btnRefreshChart2 = New DevExpress.XtraEditors.SimpleButton()
        Me.cmbChartOption2_2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbChartOption1_2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbGraphValueType2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbChartType2 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtChartTitle2 = New DevExpress.XtraEditors.TextEdit()
        Me.NavPageAddOns = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.grpExportOptions = New DevExpress.XtraEditors.GroupControl()
        Me.txtExportImage = New DevExpress.XtraEditors.TextEdit()
        Me.chkAlternateRowColor = New DevExpress.XtraEditors.CheckEdit()
        Me.txtExportTitle = New DevExpress.XtraEditors.TextEdit()
        Me.btnImageLookup = New DevExpress.XtraEditors.SimpleButton()
        Me.txtExportSubTitle1 = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl46 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportSubTitle2 = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl45 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportTitleLocation = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl44 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportFirstRow = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl43 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportImageXAxis = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl42 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportImageYAxis = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl41 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportImageHeight = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl40 = New DevExpress.XtraEditors.LabelControl()
        Me.txtExportImageWidth = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl39 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl33 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl38 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl34 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl37 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl35 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl36 = New DevExpress.XtraEditors.LabelControl()
        Me.NavPageFormulas = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.SplitContainerControl6 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.SplitContainerControl7 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.chkSummaryFormula = New DevExpress.XtraEditors.CheckButton()
        Me.LabelControl50 = New DevExpress.XtraEditors.LabelControl()
        Me.chkDetailFormula = New DevExpress.XtraEditors.CheckButton()
        Me.cmbFormulaFunction = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl51 = New DevExpress.XtraEditors.LabelControl()
        Me.txtFormulaName = New DevExpress.XtraEditors.TextEdit()
        Me.GroupControl2 = New DevExpress.XtraEditors.GroupControl()
        Me.lblExample = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl52 = New DevExpress.XtraEditors.LabelControl()
        Me.txtFormula = New DevExpress.XtraEditors.MemoEdit()
        Me.cmbDataType = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.tvFormulas = New System.Windows.Forms.TreeView()
        Me.NavPageAutoScheduler = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavFrameAS = New DevExpress.XtraBars.Navigation.NavigationFrame()
        Me.NavPaneASSetup = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPaneParameters = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageMasterJob = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.grpJobListing = New DevExpress.XtraEditors.GroupControl()
        Me.lstJobNames = New DevExpress.XtraEditors.ListBoxControl()
        Me.NavPageSettings = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavPageProfiles = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.NavBarProfiles = New DevExpress.XtraBars.Navigation.OfficeNavigationBar()
        Me.NavFrameProfiles = New DevExpress.XtraBars.Navigation.NavigationFrame()
        Me.NavPageEmail = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.nbiGroupAutomation = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiAutoScheduler = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiMasterJob = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiGroupSettings = New DevExpress.XtraNavBar.NavBarGroup()
        Me.nbiOptions = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiProfiles = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavBarItemEmail = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        Me.PanelControl7 = New DevExpress.XtraEditors.PanelControl()
        Me.PanelControl9 = New DevExpress.XtraEditors.PanelControl()
        Me.lblSelectedPage = New System.Windows.Forms.Label()
        Me.btnRefreshMap = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRefreshGauge = New DevExpress.XtraEditors.SimpleButton()
        Me.btnResetChart = New DevExpress.XtraEditors.SimpleButton()
        Me.btnChartDesigner = New DevExpress.XtraEditors.SimpleButton()
        Me.chkAdvFiltering = New DevExpress.XtraEditors.CheckButton()
        Me.chkUseAdvancedQuery = New DevExpress.XtraEditors.CheckButton()
        Me.nbiVisualizeViewer = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiVisualizeDesigner = New DevExpress.XtraNavBar.NavBarItem()
        Me.btnCheckEmailConfig = New DevExpress.XtraEditors.SimpleButton()
        Me.btnAddItems = New DevExpress.XtraEditors.SimpleButton()
        Me.nbiParameters = New DevExpress.XtraNavBar.NavBarItem()
        Me.PanelControl10 = New DevExpress.XtraEditors.PanelControl()
        Me.txtNumberOfParameterPages = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl17 = New DevExpress.XtraEditors.LabelControl()
        Me.ParameterScrollableControl = New DevExpress.XtraEditors.XtraScrollableControl()
        Me.PanelJob = New DevExpress.XtraEditors.PanelControl()
        Me.cmbDefaultControls = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.RepositoryItemTextEdit3 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.baritemDefaultControl = New DevExpress.XtraBars.BarLinkContainerItem()
        Me.RepositoryItemCheckEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.RepositoryItemRadioGroup1 = New DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup()
        Me.RepositoryItemTextEdit4 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.RepositoryItemRadioGroup2 = New DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup()
        Me.chkDefaultDetails = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultSummary = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultPivot = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultTotals = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultCharting = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultGauges = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultMaps = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultVisualize = New DevExpress.XtraBars.BarCheckItem()
        Me.chkDefaultFinishedReporting = New DevExpress.XtraBars.BarCheckItem()
        Me.nbiFinishedReportingViewer = New DevExpress.XtraNavBar.NavBarItem()
        Me.nbiFinishedReportingDesigner = New DevExpress.XtraNavBar.NavBarItem()
        Me.ImageCollection1 = New DevExpress.Utils.ImageCollection()
        Me.txtSQLAdvancedDetails = New DevExpress.XtraRichEdit.RichEditControl()
        Me.SplitContainerControl11 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.tvAdvQueryFields = New DevExpress.XtraTreeList.TreeList()
        Me.TreeListColumn3 = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.AdvancedQueryCategory = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.chkAutoComplete = New DevExpress.XtraBars.BarCheckItem()
        Me.chkAdvQueryWordWrap = New DevExpress.XtraBars.BarCheckItem()
        Me.rbnPageAdvQueryOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.rbnPageGroupQueryOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnAdvQueryUndo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAdvQueryRedo = New DevExpress.XtraBars.BarButtonItem()
        Me.rbnPageGroupAdvTextOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnAdvQueryCopy = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAdvQueryPaste = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAdvQueryCut = New DevExpress.XtraBars.BarButtonItem()
        Me.PanelControl12 = New DevExpress.XtraEditors.PanelControl()
        Me.lblAdvQueryStatus = New DevExpress.XtraEditors.LabelControl()
        Me.chkAutoCompleteFilterContains = New DevExpress.XtraBars.BarCheckItem()
        Me.chkAutoCompleteFilterStartsWith = New DevExpress.XtraBars.BarCheckItem()
        Me.btnAtTodayXYearsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnViewSqlQuery = New DevExpress.XtraBars.BarButtonItem()
        Me.SplitContainerControl8 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.lstVariableFilters = New DevExpress.XtraEditors.ListBoxControl()
        Me.PanelControl13 = New DevExpress.XtraEditors.PanelControl()
        Me.btnNewVariableFilter = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRemoveVariableFilter = New DevExpress.XtraEditors.SimpleButton()
        Me.PropertyGridVariableFilters = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.btnAddParameter = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRemoveParameter = New DevExpress.XtraEditors.SimpleButton()
        Me.PanelLinking = New DevExpress.XtraEditors.XtraScrollableControl()
        Me.SplitContainerControl12 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.PropertyGridTable = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.btnAddTable = New DevExpress.XtraEditors.SimpleButton()
        Me.btnAtFirstDayThisMonth = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtLastDayThisMonth = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtLastDayXMonthsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtLastDayXMonthsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.tvFiles = New DevExpress.XtraTreeList.TreeList()
        Me.tbFSGS = New DevExpress.XtraTab.XtraTabControl()
        Me.tbPageFilter = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPage3 = New DevExpress.XtraTab.XtraTabPage()
        Me.txtHaving = New DevExpress.XtraEditors.TextEdit()
        Me.treeListBand1 = New DevExpress.XtraTreeList.Columns.TreeListBand()
        Me.RepositoryItemPopupContainerEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemPopupContainerEdit()
        Me.treeListBand2 = New DevExpress.XtraTreeList.Columns.TreeListBand()
        Me.TLFilter = New DevExpress.XtraTreeList.TreeList()
        Me.colFilter = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.BehaviorManager1 = New DevExpress.Utils.Behaviors.BehaviorManager()
        Me.ColOp = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ColFilterValue = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ColFilterAndOr = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colAddFilter = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.btnAddFilter = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.txtFilterValue = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.cmbAndOr = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.btnValueText = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.PopupMenuReservedWordsDates = New DevExpress.XtraBars.PopupMenu()
        Me.cmbOperators = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.AddDeleteFilterImageList = New DevExpress.Utils.ImageCollection()
        Me.cmbFilterFields = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.BarSubReservedWords = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubDates = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubEnvironment = New DevExpress.XtraBars.BarSubItem()
        Me.BarSubFields = New DevExpress.XtraBars.BarSubItem()
        Me.btnAddList = New DevExpress.XtraBars.BarButtonItem()
        Me.TLFilterMenu = New DevExpress.XtraBars.PopupMenu()
        Me.BarSubParameters = New DevExpress.XtraBars.BarSubItem()
        Me.PanelControl4 = New DevExpress.XtraEditors.PanelControl()
        Me.PanelExpressionFilter = New DevExpress.XtraEditors.PanelControl()
        Me.SplitterControl1 = New DevExpress.XtraEditors.SplitterControl()
        Me.PanelControl15 = New DevExpress.XtraEditors.PanelControl()
        Me.SplitterControl2 = New DevExpress.XtraEditors.SplitterControl()
        Me.PanelControl5 = New DevExpress.XtraEditors.PanelControl()
        Me.btnAddmasterDeskList = New DevExpress.XtraBars.BarButtonItem()
        Me.TLGrouping = New DevExpress.XtraTreeList.TreeList()
        Me.ColGroup = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ColAddRemoveGroup = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.btnAddRemoveGroup = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.RepositoryItemImageComboBox1 = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.colOption = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.cmbGroupOption = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.cmbGroup = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.TLSummary = New DevExpress.XtraTreeList.TreeList()
        Me.ColSummaryField = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.CmbSummaryField = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.ColFunction = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.CmbFunction = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.ColAddRemoveSummary = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.BtnAddRemoveSummary = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.SplitterControl3 = New DevExpress.XtraEditors.SplitterControl()
        Me.PanelControl16 = New DevExpress.XtraEditors.PanelControl()
        Me.PanelControl3 = New DevExpress.XtraEditors.PanelControl()
        Me.SplitterControl4 = New DevExpress.XtraEditors.SplitterControl()
        Me.TLSorting = New DevExpress.XtraTreeList.TreeList()
        Me.colSortField = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.cmbSortFields = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.ColSortType = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.cmbSortTypes = New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox()
        Me.ColAddRemoveSort = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.btnAddRemoveSort = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.ColReturnedName = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.txtReturnedNameSummary = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.colGroupReturnedName = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.btnApplyFilterGroup = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnUpdateFilterGroupMenu = New DevExpress.XtraBars.BarButtonItem()
        Me.txtFilterStatement = New DevExpress.XtraRichEdit.RichEditControl()
        Me.ImgCollectionHeaders = New DevExpress.Utils.ImageCollection()
        Me.NbiViewErrors = New DevExpress.XtraNavBar.NavBarItem()
        Me.NavPageViewErrors = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.GridViewErrors = New DevExpress.XtraGrid.GridControl()
        Me.GridView5 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.CardView2 = New DevExpress.XtraGrid.Views.Card.CardView()
        Me.txtDataSetFilter = New DevExpress.XtraRichEdit.RichEditControl()
        Me.txtReturnedNameGroup = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.chkReplaceNumericNulls = New DevExpress.XtraBars.BarCheckItem()
        Me.BtnCreateEditValueList = New DevExpress.XtraBars.BarButtonItem()
        Me.tvColumnDescription = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.SplitContainerParameterDescription = New DevExpress.XtraEditors.SplitContainerControl()
        Me.RepositoryItemTextEdit5 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.btnAtTodayXYearsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtTodayXMonthsAgo = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtTodayXMonthsOut = New DevExpress.XtraBars.BarButtonItem()
        Me.brlcCacheFunctions = New DevExpress.XtraBars.BarLinkContainerItem()
        Me.chkINORDER = New DevExpress.XtraBars.BarCheckItem()
        Me.BtnSaveEncrypted = New DevExpress.XtraBars.BarButtonItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.FolderBrowserDialogAS = New System.Windows.Forms.FolderBrowserDialog()
        Me.fbdLookupDirectory = New System.Windows.Forms.FolderBrowserDialog()
        Me.BtnRebuildVoV = New DevExpress.XtraEditors.SimpleButton()
        Me.btnAtWRUsername = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtWRRole = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAtWREmail = New DevExpress.XtraBars.BarButtonItem()
        Me.TmrHeartbeat = New System.Windows.Forms.Timer()
        Me.TmrIdleTimeout = New System.Windows.Forms.Timer()
        Me.chkSelectTop = New DevExpress.XtraBars.BarCheckItem()
        Me.BtnAddNewGrid = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRemoveGrid = New DevExpress.XtraBars.BarButtonItem()
        Me.GridCategory = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.RbnPageGridOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnPageGroupGrid = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BarEditItemCmbGrid = New DevExpress.XtraBars.BarEditItem()
        Me.CmbGrids = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.BtnExpandAllGroups = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageGridGrouping = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnClearAllGroups = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCollapseAllGroups = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowFindPanel = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnHideFindPanel = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowFilterEditor = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageGridFilter = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnBestFitAllColumns = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnBestFitColumn = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowColumnChooser = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageGridColumns = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnShowAutoFilter = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnHideAutoFilter = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnClearFilter = New DevExpress.XtraBars.BarButtonItem()
        Me.GridCurrencyMenu = New DevExpress.XtraBars.BarSubItem()
        Me.RbnPageGridFormat = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BarSubItem1 = New DevExpress.XtraBars.BarSubItem()
        Me.BtnC0 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnC2 = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuGridDate = New DevExpress.XtraBars.BarSubItem()
        Me.BtnDate1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate2 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate4 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate5 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate6 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDate7 = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuGridNumeric = New DevExpress.XtraBars.BarSubItem()
        Me.BtnNumeric1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnNumeric2 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnNumeric3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnNumeric4 = New DevExpress.XtraBars.BarButtonItem()
        Me.MenuGridPercentage = New DevExpress.XtraBars.BarSubItem()
        Me.BtnP1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnP2 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnP3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRemoveFromFavorites = New DevExpress.XtraBars.BarButtonItem()
        Me.BarEditItem1 = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemTextEdit6 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.BtnFindTable = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowAllTables = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnExpandAllTables = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCollapseAllTables = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnViewSchema = New DevExpress.XtraBars.BarButtonItem()
        Me.PMDatabase = New DevExpress.XtraBars.PopupMenu()
        Me.PMTable = New DevExpress.XtraBars.PopupMenu()
        Me.BtnConnect = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnShowFavoriteDBTables = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroupTablesAndFields = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.LabelControl85 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl84 = New DevExpress.XtraEditors.LabelControl()
        Me.lblAppInfoNextCheck = New DevExpress.XtraEditors.LabelControl()
        Me.lblAppInfoRegisterDAte = New DevExpress.XtraEditors.LabelControl()
        Me.lblAppInfoSite = New DevExpress.XtraEditors.LabelControl()
        Me.lblAppInfoType = New DevExpress.XtraEditors.LabelControl()
        Me.lblAppInfoInstallationID = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl89 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl88 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl87 = New DevExpress.XtraEditors.LabelControl()
        Me.CmbVoVViews = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.SaveFileDialogChart = New System.Windows.Forms.SaveFileDialog()
        Me.sfdVoV = New System.Windows.Forms.SaveFileDialog()
        Me.sfdProfile = New System.Windows.Forms.SaveFileDialog()
        Me.SaveFileDialog2 = New System.Windows.Forms.SaveFileDialog()
        Me.sfdMasterJob = New System.Windows.Forms.SaveFileDialog()
        Me.sfdAutoScheduler = New System.Windows.Forms.SaveFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialogVoV = New System.Windows.Forms.OpenFileDialog()
        Me.OfdQuaneVoOptions = New System.Windows.Forms.OpenFileDialog()
        Me.ofdExportImage = New System.Windows.Forms.OpenFileDialog()
        Me.ofdProfile = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialogMasterJob = New System.Windows.Forms.OpenFileDialog()
        Me.ofdFormula = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialogAS = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialogVDMView = New System.Windows.Forms.OpenFileDialog()
        Me.colEnabled = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.chkFilterEnabled = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.lblConnected = New DevExpress.XtraBars.BarStaticItem()
        Me.lblConnecting = New DevExpress.XtraBars.BarStaticItem()
        Me.lblDisconnected = New DevExpress.XtraBars.BarStaticItem()
        Me.NavBarItemLogs = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.NavPageLogs = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.GridSessionLogs = New DevExpress.XtraGrid.GridControl()
        Me.GridView7 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.CardView4 = New DevExpress.XtraGrid.Views.Card.CardView()
        Me.TabLogs = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPage2 = New DevExpress.XtraTab.XtraTabPage()
        Me.BtnEditConnection = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnEditExistingConnection = New DevExpress.XtraBars.BarButtonItem()
        Me.ColMDSOnly = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ChkMDSOnly = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.AdornerManager = New DevExpress.Utils.VisualEffects.AdornerUIManager()
        Me.BadgeSQLError = New DevExpress.Utils.VisualEffects.Badge()
        Me.BadgeMinorErrors = New DevExpress.Utils.VisualEffects.Badge()
        Me.BtnChangeViewConnections = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnLoadAllTables = New DevExpress.XtraBars.BarButtonItem()
        Me.TmrUsage = New System.Windows.Forms.Timer()
        Me.ChkAutoRefreshVisualize = New DevExpress.XtraBars.BarCheckItem()
        Me.BarItemRefreshInterval = New DevExpress.XtraBars.BarEditItem()
        Me.TxtRefreshInterval = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.BarStaticItem2 = New DevExpress.XtraBars.BarStaticItem()
        Me.VisualizeCategory = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.RbnPageVisualize = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnPageGroupVisualizeSettings = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.LblStatus = New DevExpress.XtraEditors.LabelControl()
        Me.BtnReactivate = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnDeactivateLicense = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl90 = New DevExpress.XtraEditors.LabelControl()
        Me.BtnConvertLicense = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnViewLicenses = New DevExpress.XtraEditors.SimpleButton()
        Me.OfdImportFile = New System.Windows.Forms.OpenFileDialog()
        Me.RbnPageQueryOptions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RbnGroupExpressions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RbnPageGroupPostQuery = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BrlcDatabaseFunctions = New DevExpress.XtraBars.BarLinkContainerItem()
        Me.ChkNativeSQL = New DevExpress.XtraBars.BarCheckItem()
        Me.ChkUseTableAlias = New DevExpress.XtraBars.BarCheckItem()
        Me.BtnRefreshLogs = New DevExpress.XtraEditors.SimpleButton()
        Me.lblNETVersion = New DevExpress.XtraEditors.LabelControl()
        Me.BtnOpenViewLocation = New DevExpress.XtraBars.BarButtonItem()
        Me.LblMDSView = New DevExpress.XtraBars.BarStaticItem()
        Me.BtnInspectView = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCommunity = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageCommunity = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnPageGroupSpecialInfo = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnNews = New DevExpress.XtraBars.BarButtonItem()
        Me.BadgePromoteCommunity = New DevExpress.Utils.VisualEffects.Badge()
        Me.OfdAddTableFromView = New System.Windows.Forms.OpenFileDialog()
        Me.BtnAddDatabaseFile = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRefreshDatabaseFile = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnEditDatabaseFile = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDeleteDatabaseFile = New DevExpress.XtraBars.BarButtonItem()
        Me.PMDatabaseFiles = New DevExpress.XtraBars.PopupMenu()
        Me.ToggleParagraphAlignmentThaiDistributeItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentThaiDistributeItem()
        Me.BarButtonGroup7 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ChangeParagraphLineSpacingItem1 = New DevExpress.XtraRichEdit.UI.ChangeParagraphLineSpacingItem()
        Me.SetSingleParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetSingleParagraphSpacingItem()
        Me.SetSesquialteralParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetSesquialteralParagraphSpacingItem()
        Me.SetDoubleParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetDoubleParagraphSpacingItem()
        Me.ShowLineSpacingFormItem1 = New DevExpress.XtraRichEdit.UI.ShowLineSpacingFormItem()
        Me.AddSpacingBeforeParagraphItem1 = New DevExpress.XtraRichEdit.UI.AddSpacingBeforeParagraphItem()
        Me.RemoveSpacingBeforeParagraphItem1 = New DevExpress.XtraRichEdit.UI.RemoveSpacingBeforeParagraphItem()
        Me.AddSpacingAfterParagraphItem1 = New DevExpress.XtraRichEdit.UI.AddSpacingAfterParagraphItem()
        Me.RemoveSpacingAfterParagraphItem1 = New DevExpress.XtraRichEdit.UI.RemoveSpacingAfterParagraphItem()
        Me.ChangeParagraphBackColorItem1 = New DevExpress.XtraRichEdit.UI.ChangeParagraphBackColorItem()
        Me.FindItem1 = New DevExpress.XtraRichEdit.UI.FindItem()
        Me.ReplaceItem1 = New DevExpress.XtraRichEdit.UI.ReplaceItem()
        Me.RbnPageCatNotes = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.RbnPageNotes = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.ClipboardRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup()
        Me.FontRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.FontRibbonPageGroup()
        Me.ParagraphRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup()
        Me.EditingRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup()
        Me.RichEditBarController1 = New DevExpress.XtraRichEdit.UI.RichEditBarController()
        Me.SplitContainerDrillDown = New DevExpress.XtraEditors.SplitContainerControl()
        Me.GridControlDeepSeeDrillDown = New DevExpress.XtraGrid.GridControl()
        Me.GridView8 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.CardView5 = New DevExpress.XtraGrid.Views.Card.CardView()
        Me.AddDBFileTextSubMenu = New DevExpress.XtraBars.BarSubItem()
        Me.BtnAddDatabaseFileFixedWidth = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAddDatabaseFileTextTemplate = New DevExpress.XtraBars.BarButtonItem()
        Me.LblNullValueText = New DevExpress.XtraEditors.LabelControl()
        Me.TxtNullValueText = New DevExpress.XtraEditors.TextEdit()
        Me.TemplateTypesSubMenu = New DevExpress.XtraBars.BarSubItem()
        Me.BtnSaveTemplate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnFACSTemplate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCustomTemplate = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageCategoryCalendar = New DevExpress.XtraBars.Ribbon.RibbonPageCategory()
        Me.SVGCollection = New DevExpress.Utils.SvgImageCollection()
        Me.BtnAddCommandTable = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnEditCommandTable = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDeleteCommandTable = New DevExpress.XtraBars.BarButtonItem()
        Me.PopupMenu1 = New DevExpress.XtraBars.PopupMenu()
        Me.PMCommandTables = New DevExpress.XtraBars.PopupMenu()
        Me.BtnRenameCommandTable = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnEditCommandTableDescription = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDeleteDatabase = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnImportCommandTable = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnLoadSelection = New DevExpress.XtraBars.BarButtonItem()
        Me.NavPageASSettings = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.ASScheduler = New DevExpress.XtraScheduler.SchedulerControl()
        Me.SchedulerDataStorage1 = New DevExpress.XtraScheduler.SchedulerDataStorage()
        Me.BtnNewASJob = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageCalendarOptions = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RbnPageGroupSchedulerJobs = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.TmrScheduler = New System.Windows.Forms.Timer()
        Me.BtnOpenASJob = New DevExpress.XtraBars.BarButtonItem()
        Me.SimpleSeparator1 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.PropertyGridAll = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.LstSchedulerViews = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.RbnPageSchedulerJob = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.BtnAddView = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroupSchedulerView = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.LstExecutions = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.RbnPageGroupExecutions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BtnAddSchedulerExecutionWizard = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnSaveASJob = New DevExpress.XtraBars.BarButtonItem()
        Me.SplitContainerASViewsExecutions = New DevExpress.XtraEditors.SplitContainerControl()
        Me.GroupControl3 = New DevExpress.XtraEditors.GroupControl()
        Me.GroupControl4 = New DevExpress.XtraEditors.GroupControl()
        Me.BtnAddSchedulerExecution = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCopySchedulerExecution = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRemoveSchedulerExecution = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnRemoveSchedulerView = New DevExpress.XtraBars.BarButtonItem()
        Me.NbiGroupVisualize = New DevExpress.XtraNavBar.NavBarGroup()
        Me.NbiGroupFinishedReports = New DevExpress.XtraNavBar.NavBarGroup()
        Me.LblASInfo = New DevExpress.XtraBars.BarStaticItem()
        Me.TmrASDelay = New System.Windows.Forms.Timer()
        Me.PopupMenuSchedulerView = New DevExpress.XtraBars.PopupMenu()
        Me.PopupMenuSchedulerExecution = New DevExpress.XtraBars.PopupMenu()
        Me.BtnInsights = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnSchedulerJobHome = New DevExpress.XtraBars.BarButtonItem()
        Me.NbiScheduleJob = New DevExpress.XtraNavBar.NavBarItem()
        Me.SwitchToDayViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToDayViewItem()
        Me.SwitchToWorkWeekViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToWorkWeekViewItem()
        Me.SwitchToWeekViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToWeekViewItem()
        Me.SwitchToFullWeekViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToFullWeekViewItem()
        Me.SwitchToMonthViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToMonthViewItem()
        Me.SwitchToTimelineViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToTimelineViewItem()
        Me.SwitchToGanttViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToGanttViewItem()
        Me.SwitchToAgendaViewItem1 = New DevExpress.XtraScheduler.UI.SwitchToAgendaViewItem()
        Me.SwitchTimeScalesItem1 = New DevExpress.XtraScheduler.UI.SwitchTimeScalesItem()
        Me.ChangeScaleWidthItem1 = New DevExpress.XtraScheduler.UI.ChangeScaleWidthItem()
        Me.RepositoryItemSpinEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.SwitchTimeScalesCaptionItem1 = New DevExpress.XtraScheduler.UI.SwitchTimeScalesCaptionItem()
        Me.SwitchCompressWeekendItem1 = New DevExpress.XtraScheduler.UI.SwitchCompressWeekendItem()
        Me.SwitchShowWorkTimeOnlyItem1 = New DevExpress.XtraScheduler.UI.SwitchShowWorkTimeOnlyItem()
        Me.SwitchCellsAutoHeightItem1 = New DevExpress.XtraScheduler.UI.SwitchCellsAutoHeightItem()
        Me.ChangeSnapToCellsUIItem1 = New DevExpress.XtraScheduler.UI.ChangeSnapToCellsUIItem()
        Me.ActiveViewRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.ActiveViewRibbonPageGroup()
        Me.TimeScaleRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.TimeScaleRibbonPageGroup()
        Me.LayoutRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.LayoutRibbonPageGroup()
        Me.SchedulerBarController1 = New DevExpress.XtraScheduler.UI.SchedulerBarController()
        Me.SplitterASViewsExecutionsParameters = New DevExpress.XtraEditors.SplitterControl()
        Me.EditAppointmentQueryItem1 = New DevExpress.XtraScheduler.UI.EditAppointmentQueryItem()
        Me.EditOccurrenceUICommandItem1 = New DevExpress.XtraScheduler.UI.EditOccurrenceUICommandItem()
        Me.EditSeriesUICommandItem1 = New DevExpress.XtraScheduler.UI.EditSeriesUICommandItem()
        Me.DeleteAppointmentsItem1 = New DevExpress.XtraScheduler.UI.DeleteAppointmentsItem()
        Me.DeleteOccurrenceItem1 = New DevExpress.XtraScheduler.UI.DeleteOccurrenceItem()
        Me.DeleteSeriesItem1 = New DevExpress.XtraScheduler.UI.DeleteSeriesItem()
        Me.SplitAppointmentItem1 = New DevExpress.XtraScheduler.UI.SplitAppointmentItem()
        Me.ChangeAppointmentStatusItem1 = New DevExpress.XtraScheduler.UI.ChangeAppointmentStatusItem()
        Me.ChangeAppointmentLabelItem1 = New DevExpress.XtraScheduler.UI.ChangeAppointmentLabelItem()
        Me.ToggleRecurrenceItem1 = New DevExpress.XtraScheduler.UI.ToggleRecurrenceItem()
        Me.ChangeAppointmentReminderItem1 = New DevExpress.XtraScheduler.UI.ChangeAppointmentReminderItem()
        Me.RepositoryItemDuration1 = New DevExpress.XtraScheduler.UI.RepositoryItemDuration()
        Me.ActionsRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.ActionsRibbonPageGroup()
        Me.OptionsRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.OptionsRibbonPageGroup()
        Me.NewAppointmentItem1 = New DevExpress.XtraScheduler.UI.NewAppointmentItem()
        Me.NewRecurringAppointmentItem1 = New DevExpress.XtraScheduler.UI.NewRecurringAppointmentItem()
        Me.NavigateViewBackwardItem1 = New DevExpress.XtraScheduler.UI.NavigateViewBackwardItem()
        Me.NavigateViewForwardItem1 = New DevExpress.XtraScheduler.UI.NavigateViewForwardItem()
        Me.GotoTodayItem1 = New DevExpress.XtraScheduler.UI.GotoTodayItem()
        Me.ViewZoomInItem1 = New DevExpress.XtraScheduler.UI.ViewZoomInItem()
        Me.ViewZoomOutItem1 = New DevExpress.XtraScheduler.UI.ViewZoomOutItem()
        Me.GroupByNoneItem1 = New DevExpress.XtraScheduler.UI.GroupByNoneItem()
        Me.GroupByDateItem1 = New DevExpress.XtraScheduler.UI.GroupByDateItem()
        Me.GroupByResourceItem1 = New DevExpress.XtraScheduler.UI.GroupByResourceItem()
        Me.AppointmentRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.AppointmentRibbonPageGroup()
        Me.NavigatorRibbonPageGroup1 = New DevExpress.XtraScheduler.UI.NavigatorRibbonPageGroup()
        Me.dvgReportResults = New DevExpress.XtraGrid.GridControl()
        Me.GridView1 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.CardView1 = New DevExpress.XtraGrid.Views.Card.CardView()
        Me.OfdView = New System.Windows.Forms.OpenFileDialog()
        Me.BarButtonItem3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnEditExecutionWizard = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnSaveAsASJob = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnBulkExecutionCreation = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAddLegacyJobs = New DevExpress.XtraBars.BarButtonItem()
        Me.OFDLegacyASJobs = New System.Windows.Forms.OpenFileDialog()
        Me.BtnInstallASService = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnUninstallASService = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageASService = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.BtnAtXMonthsAgoEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXMonthsOutStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXMonthsOutEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXWeeksAgoStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXWeeksAgoEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXWeeksOutStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXWeeksOutEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.PopupMenu2 = New DevExpress.XtraBars.PopupMenu()
        Me.PopupMenu3 = New DevExpress.XtraBars.PopupMenu()
        Me.PopupMenu4 = New DevExpress.XtraBars.PopupMenu()
        Me.PopupMenu5 = New DevExpress.XtraBars.PopupMenu()
        Me.BtnAtXYearsAgoStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXYearsAgoEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.PopupMenu6 = New DevExpress.XtraBars.PopupMenu()
        Me.BtnAtYearsOutStartDate = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAtXYearsOutEndDate = New DevExpress.XtraBars.BarButtonItem()
        Me.PopupMenu7 = New DevExpress.XtraBars.PopupMenu()
        Me.BtnImportCalendarFile1 = New DevExpress.XtraBars.BarButtonItem()
        Me.NavBarItemSchedulerSQL = New DevExpress.XtraBars.Navigation.NavigationBarItem()
        Me.NavPageSchedulerConnection = New DevExpress.XtraBars.Navigation.NavigationPage()
        Me.GroupControl6 = New DevExpress.XtraEditors.GroupControl()
        Me.txtServerSQLScheduler = New DevExpress.XtraEditors.TextEdit()
        Me.ChkSSLTLSScheduler = New DevExpress.XtraEditors.CheckEdit()
        Me.LabelControl63 = New DevExpress.XtraEditors.LabelControl()
        Me.btnTestConnectionSQLScheduler = New DevExpress.XtraEditors.SimpleButton()
        Me.chkTrustedScheduler = New DevExpress.XtraEditors.CheckEdit()
        Me.txtPasswordSQLScheduler = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl53 = New DevExpress.XtraEditors.LabelControl()
        Me.txtPortSQLScheduler = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl54 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl58 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsernameSQLScheduler = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl56 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl55 = New DevExpress.XtraEditors.LabelControl()
        Me.txtDatabaseSQLScheduler = New DevExpress.XtraEditors.TextEdit()
        Me.BtnImportCalendar = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnClearAllAppointments = New DevExpress.XtraBars.BarButtonItem()
        Me.RbnPageSchedulerTasks = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup3 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.ChkEmbeddedCTs = New DevExpress.XtraBars.BarCheckItem()
        Me.BtnDeleteFR = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnDeleteVisualize = New DevExpress.XtraBars.BarButtonItem()
        Me.ChkRedactQuery = New DevExpress.XtraBars.BarCheckItem()
        Me.BarSubDefinedFields = New DevExpress.XtraBars.BarSubItem()
        Me.ChkTransposeDetail = New DevExpress.XtraBars.BarCheckItem()
        Me.ChkTransposeSummary = New DevExpress.XtraBars.BarCheckItem()
        Me.RepositoryItemCheckEdit2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.CmbTransposedSummary = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.CmbTransposedDetails = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.DTPLogEndDate = New DevExpress.XtraEditors.DateEdit()
        Me.DTPLogStartDate = New DevExpress.XtraEditors.DateEdit()
        Me.LblLogsTo = New DevExpress.XtraEditors.LabelControl()
        Me.CmbMultiQuery = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.BtnEditMultiQuerySplitter = New DevExpress.XtraBars.BarButtonItem()
        Me.MainMenuSubGroupingSorting = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSubQuery = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSubEmbed = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSubPostQuery = New DevExpress.XtraBars.BarSubItem()
        Me.MainMenuSubDelete = New DevExpress.XtraBars.BarSubItem()
        Me.SkinPaletteRibbonGalleryBarItem1 = New DevExpress.XtraBars.SkinPaletteRibbonGalleryBarItem()
        Me.SVGCollectionDatatypes = New DevExpress.Utils.SvgImageCollection()
        Me.SVGOperatorImageCollection = New DevExpress.Utils.SvgImageCollection()
        Me.SVGParametersImageCollection = New DevExpress.Utils.SvgImageCollection()
        Me.BtnEditMultiQueryNameSplitter = New DevExpress.XtraBars.BarButtonItem()
        Me.TabControlParameters = New DevExpress.XtraTab.XtraTabControl()
        Me.TabPageParameters = New DevExpress.XtraTab.XtraTabPage()
        Me.TabPageVariableFilters = New DevExpress.XtraTab.XtraTabPage()
        Me.NbiBridgitAI = New DevExpress.XtraNavBar.NavBarItem()
        Me.BtnAskBridgitAI_Logs = New DevExpress.XtraBars.BarButtonItem()
        Me.PMLogs = New DevExpress.XtraBars.PopupMenu()
        Me.BtnAskBridgit_Detail_Summary = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnAskBridgit_Summary = New DevExpress.XtraBars.BarButtonItem()
        Me.SpellChecker1 = New DevExpress.XtraSpellChecker.SpellChecker()
        Me.BtnAskBridgitAI_LogsService = New DevExpress.XtraBars.BarButtonItem()
        Me.PMServiceLogs = New DevExpress.XtraBars.PopupMenu()
        Me.BtnDeleteExpression = New DevExpress.XtraBars.BarButtonItem()
        Me.PMExpressions = New DevExpress.XtraBars.PopupMenu()
        Me.PropertyGridLink = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.BtnDeleteDBF = New DevExpress.XtraBars.BarButtonItem()
        Me.PMDBFs = New DevExpress.XtraBars.PopupMenu()
        Me.ChkDataWarehouseDetails = New DevExpress.XtraBars.BarCheckItem()
        Me.RbnPageGroupDataWarehouse = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.ChkDatawarehouseSummary = New DevExpress.XtraBars.BarCheckItem()
        Me.ChkDataWarehouseAppendDetails = New DevExpress.XtraBars.BarCheckItem()
        Me.ChkDatawarehouseAppendSummary = New DevExpress.XtraBars.BarCheckItem()
        Me.EditItemDataWarehouseDetailsConnection = New DevExpress.XtraBars.BarEditItem()
        Me.CmbDatawarehouseDetailsConnection = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.EditItemDatawarehouseDetailsTable = New DevExpress.XtraBars.BarEditItem()
        Me.BtnSendToPivotTab = New DevExpress.XtraEditors.SimpleButton()
        Me.PivotCubePreview = New DevExpress.XtraPivotGrid.PivotGridControl()
        Me.TLMeasures = New DevExpress.XtraTreeList.TreeList()
        Me.TLColumnGroups = New DevExpress.XtraTreeList.TreeList()
        Me.TLRowGroups = New DevExpress.XtraTreeList.TreeList()
        Me.TLCubeFilter = New DevExpress.XtraTreeList.TreeList()
        Me.BtnAppend = New DevExpress.XtraBars.BarButtonItem()
        Me.TxtLogDays = New DevExpress.XtraEditors.TextEdit()
        Me.LblDays = New DevExpress.XtraEditors.LabelControl()
        Me.SplitContainerDeepSee = New DevExpress.XtraEditors.SplitContainerControl()
        Me.TLMDXFields = New DevExpress.XtraTreeList.TreeList()
        Me.ChkEnableSlideShow = New DevExpress.XtraBars.BarCheckItem()
        Me.ChkRestoreBetweenSlides = New DevExpress.XtraBars.BarCheckItem()
        Me.SplitContainerColumnsAndRows = New DevExpress.XtraEditors.SplitContainerControl()
        Me.SplitContainerMeasuresAndFilters = New DevExpress.XtraEditors.SplitContainerControl()

        Me.l.BeginInit()
        Me.RibbonStatusBar.Ribbon = Me.l
        Me.lstFilterMenuStrip.Ribbon = Me.l
        Me.ContexMenuStripGraph.Ribbon = Me.l
        Me.ContextMenuStripGroupBy.Ribbon = Me.l
        Me.ContextMenuStripDVGSummary.Ribbon = Me.l
        Me.ContextMenuStripFilter.Ribbon = Me.l
        Me.ContextMenuStripAdvancedFilter.Ribbon = Me.l
        Me.ContextMenuStripAdvancedSearch.Ribbon = Me.l
        Me.ContextMenuStripDVG.Ribbon = Me.l
        Me.lstFilterEditMenu.Ribbon = Me.l
        Me.PrintingMenuStrip.Ribbon = Me.l
        Me.PivotMenuStrip.Ribbon = Me.l
        Me.MainMenu.Ribbon = Me.l
        Me.NavBarMain.Name = "NavBarMain"
        Me.NavBarItemView.Text = "View"
        Me.NavBarMain.Items.Add(Me.NavBarItemView)
        Me.NavBarItemAutomation.Text = "Automation"
        Me.NavBarMain.Items.Add(Me.NavBarItemAutomation)
        Me.ContextMenuStripAddFormula.Ribbon = Me.l
        Me.NavBarItemFinishedReporting.Text = "Finished Reporting"
        Me.NavBarMain.Items.Add(Me.NavBarItemFinishedReporting)
        Me.iOpen.Caption = "Open"
        Me.l.Items.Add(Me.iOpen)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.iOpen)
        Me.iSave.Caption = "Save"
        Me.l.Items.Add(Me.iSave)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.iSave)
        Me.iSaveAs.Caption = "Save As"
        Me.l.Items.Add(Me.iSaveAs)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.iSaveAs)
        Me.RecentToolStripMenuItem.Caption = "Recent"
        Me.l.Items.Add(Me.RecentToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.RecentToolStripMenuItem)
        Me.ResetToolStripMenuItem.Caption = "Reset"
        Me.l.Items.Add(Me.ResetToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.ResetToolStripMenuItem)
        Me.btnAbortSearch.Caption = "Abort Search"
        Me.l.Items.Add(Me.btnAbortSearch)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.btnAbortSearch)
        Me.chkAutoSchedulerEnable.Caption = "Auto Scheduler Enable"
        Me.l.Items.Add(Me.chkAutoSchedulerEnable)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.chkAutoSchedulerEnable)
        Me.SelfpayToolStripMenuItem.Caption = "Selfpay"
        Me.l.Items.Add(Me.SelfpayToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SelfpayToolStripMenuItem)
        Me.InsuranceToolStripMenuItem.Caption = "Insurance"
        Me.l.Items.Add(Me.InsuranceToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.InsuranceToolStripMenuItem)
        Me.BothToolStripMenuItem.Caption = "Both"
        Me.l.Items.Add(Me.BothToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.BothToolStripMenuItem)
        Me.ValidateMasterDeskListToolStripMenuItem.Caption = "Validate Master Desk List"
        Me.l.Items.Add(Me.ValidateMasterDeskListToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.ValidateMasterDeskListToolStripMenuItem)
        Me.chkClientSideGrouping.Caption = "Client Side Grouping"
        Me.l.Items.Add(Me.chkClientSideGrouping)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.chkClientSideGrouping)
        Me.chkClientSideSorting.Caption = "Client Side Sorting"
        Me.l.Items.Add(Me.chkClientSideSorting)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.chkClientSideSorting)
        Me.ImpliedANDToolStripMenuItem.Caption = "Implied AND"
        Me.l.Items.Add(Me.ImpliedANDToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.ImpliedANDToolStripMenuItem)
        Me.chkSelectDistinct.Caption = "Select Distinct"
        Me.l.Items.Add(Me.chkSelectDistinct)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.chkSelectDistinct)
        Me.SummaryOnlyViewToolStripMenuItem.Caption = "Summary Only View"
        Me.l.Items.Add(Me.SummaryOnlyViewToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryOnlyViewToolStripMenuItem)
        Me.btnExportDetailsPDF.Caption = "Export Details PDF"
        Me.l.Items.Add(Me.btnExportDetailsPDF)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.btnExportDetailsPDF)
        Me.btnExportDetailsHTML.Caption = "Export Details HTML"
        Me.l.Items.Add(Me.btnExportDetailsHTML)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.btnExportDetailsHTML)
        Me.btnExportDetailsCSV.Caption = "Export Details CSV"
        Me.l.Items.Add(Me.btnExportDetailsCSV)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.btnExportDetailsCSV)
        Me.UserGuideToolStripMenuItem.Caption = "User Guide"
        Me.l.Items.Add(Me.UserGuideToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.UserGuideToolStripMenuItem)
        Me.iAbout.Caption = "About"
        Me.l.Items.Add(Me.iAbout)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.iAbout)
        Me.RegisterVDMToolStripMenuItem.Caption = "Register VDM"
        Me.l.Items.Add(Me.RegisterVDMToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.RegisterVDMToolStripMenuItem)
        Me.SupportToolStripMenuItem.Caption = "Support"
        Me.l.Items.Add(Me.SupportToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SupportToolStripMenuItem)
        Me.CUCrosswalkToolStripMenuItem.Caption = "CUCrosswalk"
        Me.l.Items.Add(Me.CUCrosswalkToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.CUCrosswalkToolStripMenuItem)
        Me.AutoUpdateToolStripMenuItem.Caption = "Auto Update"
        Me.l.Items.Add(Me.AutoUpdateToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.AutoUpdateToolStripMenuItem)
        Me.btnShowAdvancedDetail.Caption = "Show Advanced Detail"
        Me.l.Items.Add(Me.btnShowAdvancedDetail)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.btnShowAdvancedDetail)
        Me.ProgressBar1.Caption = "Progress Bar1"
        Me.l.Items.Add(Me.ProgressBar1)
        Me.RibbonStatusBar.ItemLinks.Add(Me.ProgressBar1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemProgressBar1)
        Me.tssRowCount.Caption = "tss Row Count"
        Me.l.Items.Add(Me.tssRowCount)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssRowCount)
        Me.tssSummary.Caption = "tss Summary"
        Me.l.Items.Add(Me.tssSummary)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssSummary)
        Me.tssClientSideGrouping.Caption = "tss Client Side Grouping"
        Me.l.Items.Add(Me.tssClientSideGrouping)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssClientSideGrouping)
        Me.tssClientSideSorting.Caption = "tss Client Side Sorting"
        Me.l.Items.Add(Me.tssClientSideSorting)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssClientSideSorting)
        Me.tssASJobError.Caption = "tss ASJob Error"
        Me.l.Items.Add(Me.tssASJobError)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssASJobError)
        Me.AddEqualSpeedFilterToolStripMenuItem.Caption = "Add Equal Speed Filter"
        Me.l.Items.Add(Me.AddEqualSpeedFilterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.AddEqualSpeedFilterToolStripMenuItem)
        Me.AddNotEqualSpeedFilterToolStripMenuItem.Caption = "Add Not Equal Speed Filter"
        Me.l.Items.Add(Me.AddNotEqualSpeedFilterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.AddNotEqualSpeedFilterToolStripMenuItem)
        Me.CreateLocalListToolStripMenuItem.Caption = "Create Local List"
        Me.l.Items.Add(Me.CreateLocalListToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.CreateLocalListToolStripMenuItem)
        Me.DetailsChangeColumnNameToolStripMenuItem.Caption = "Details Change Column Name"
        Me.l.Items.Add(Me.DetailsChangeColumnNameToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.DetailsChangeColumnNameToolStripMenuItem)
        Me.HideColumnToolStripMenuItem.Caption = "Hide Column"
        Me.l.Items.Add(Me.HideColumnToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.HideColumnToolStripMenuItem)
        Me.BarSubItem2.Caption = "Sub Item2"
        Me.l.Items.Add(Me.BarSubItem2)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.BarSubItem2)
        Me.DateOption5ToolStripMenuItem.Caption = "Date Option5"
        Me.l.Items.Add(Me.DateOption5ToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.DateOption5ToolStripMenuItem)
        Me.SummaryAddEqualSpeedFilterToolStripMenuItem.Caption = "Summary Add Equal Speed Filter"
        Me.l.Items.Add(Me.SummaryAddEqualSpeedFilterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryAddEqualSpeedFilterToolStripMenuItem)
        Me.SummaryAddNotEqualSpeedFilterToolStripMenuItem.Caption = "Summary Add Not Equal Speed Filter"
        Me.l.Items.Add(Me.SummaryAddNotEqualSpeedFilterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryAddNotEqualSpeedFilterToolStripMenuItem)
        Me.SummaryChangeColumnNameToolStripMenuItem.Caption = "Summary Change Column Name"
        Me.l.Items.Add(Me.SummaryChangeColumnNameToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryChangeColumnNameToolStripMenuItem)
        Me.SummaryDateOption5ToolStripMenuItem.Caption = "Summary Date Option5"
        Me.l.Items.Add(Me.SummaryDateOption5ToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryDateOption5ToolStripMenuItem)
        Me.SummaryAlignCenterToolStripMenuItem.Caption = "Summary Align Center"
        Me.l.Items.Add(Me.SummaryAlignCenterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryAlignCenterToolStripMenuItem)
        Me.HideSummaryColumnToolStripMenuItem.Caption = "Hide Summary Column"
        Me.l.Items.Add(Me.HideSummaryColumnToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.HideSummaryColumnToolStripMenuItem)
        Me.BarSubItem9.Caption = "Sub Item9"
        Me.l.Items.Add(Me.BarSubItem9)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.BarSubItem9)
        Me.BarSubItem18.Caption = "Sub Item18"
        Me.l.Items.Add(Me.BarSubItem18)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.BarSubItem18)
        Me.GroupByMonthToolStripMenuItem.Caption = "Group By Month"
        Me.l.Items.Add(Me.GroupByMonthToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.GroupByMonthToolStripMenuItem)
        Me.GroupByQuarterToolStripMenuItem.Caption = "Group By Quarter"
        Me.l.Items.Add(Me.GroupByQuarterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.GroupByQuarterToolStripMenuItem)
        Me.GroupByYearToolStripMenuItem.Caption = "Group By Year"
        Me.l.Items.Add(Me.GroupByYearToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.GroupByYearToolStripMenuItem)
        Me.RemoveGroupByToolStripMenuItem.Caption = "Remove Group By"
        Me.l.Items.Add(Me.RemoveGroupByToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.RemoveGroupByToolStripMenuItem)
        Me.InsertListToolStripMenuItem.Caption = "Insert List"
        Me.l.Items.Add(Me.InsertListToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.InsertListToolStripMenuItem)
        Me.InsertMasterDeskListMenuItem.Caption = "Insert Master Desk List Menu"
        Me.l.Items.Add(Me.InsertMasterDeskListMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.InsertMasterDeskListMenuItem)
        Me.StandardFilterToolStripMenuItem.Caption = "Standard Filter"
        Me.l.Items.Add(Me.StandardFilterToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.StandardFilterToolStripMenuItem)
        Me.DetailsToolStripMenuItem.Caption = "Details"
        Me.l.Items.Add(Me.DetailsToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.DetailsToolStripMenuItem)
        Me.SummaryToolStripMenuItem.Caption = "Summary"
        Me.l.Items.Add(Me.SummaryToolStripMenuItem)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.SummaryToolStripMenuItem)
        Me.iSaveWithData.Caption = "Save With Data"
        Me.l.Items.Add(Me.iSaveWithData)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.iSaveWithData)
        Me.txtAdvancedQueryEnabled.Caption = "Advanced Query Enabled"
        Me.l.Items.Add(Me.txtAdvancedQueryEnabled)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.txtAdvancedQueryEnabled)
        Me.rbnPageGroupRestAbort.Name = "rbnPageGroupRestAbort"
        Me.rbnPageGroupRestAbort.Text = "Rest Abort"
        Me.homeRibbonPage.Groups.Add(Me.rbnPageGroupRestAbort)
        Me.btnAtUsername.Caption = "At Username"
        Me.l.Items.Add(Me.btnAtUsername)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtUsername)
        Me.btnAtWorkstation.Caption = "At Workstation"
        Me.l.Items.Add(Me.btnAtWorkstation)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtWorkstation)
        Me.btnAtDomain.Caption = "At Domain"
        Me.l.Items.Add(Me.btnAtDomain)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtDomain)
        Me.btnAtConnectionUsername.Caption = "At Connection Username"
        Me.l.Items.Add(Me.btnAtConnectionUsername)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtConnectionUsername)
        Me.btnAtDSN.Caption = "At DSN"
        Me.l.Items.Add(Me.btnAtDSN)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtDSN)
        Me.btnAtServerName.Caption = "At Server Name"
        Me.l.Items.Add(Me.btnAtServerName)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtServerName)
        Me.btnAtDatabase.Caption = "At Database"
        Me.l.Items.Add(Me.btnAtDatabase)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAtDatabase)
        Me.NavBarItemVisualize.Text = "Visualize"
        Me.NavBarMain.Items.Add(Me.NavBarItemVisualize)
        Me.btnVisualizeDesigner.Caption = "Visualize Designer"
        Me.l.Items.Add(Me.btnVisualizeDesigner)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnVisualizeDesigner)
        Me.NavBarControlMain.Name = "NavBarControlMain"
        Me.nbiGroupStandard.Caption = "Standard"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupStandard)
        Me.nbiTablesAndFields.Caption = "Tables And Fields"
        Me.NavBarControlMain.Items.Add(Me.nbiTablesAndFields)
        Me.nbiGroupStandard.ItemLinks.Add(Me.nbiTablesAndFields)
        Me.nbiFSGS.Caption = "FSGS"
        Me.NavBarControlMain.Items.Add(Me.nbiFSGS)
        Me.nbiGroupStandard.ItemLinks.Add(Me.nbiFSGS)
        Me.nbiLinking.Caption = "Linking"
        Me.NavBarControlMain.Items.Add(Me.nbiLinking)
        Me.nbiGroupStandard.ItemLinks.Add(Me.nbiLinking)
        Me.nbiAdvQuery.Caption = "Adv Query"
        Me.NavBarControlMain.Items.Add(Me.nbiAdvQuery)
        Me.nbiGroupStandard.ItemLinks.Add(Me.nbiAdvQuery)
        Me.nbiGroupData.Caption = "Data"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupData)
        Me.nbiDetails.Caption = "Details"
        Me.NavBarControlMain.Items.Add(Me.nbiDetails)
        Me.nbiGroupData.ItemLinks.Add(Me.nbiDetails)
        Me.nbiSummary.Caption = "Summary"
        Me.NavBarControlMain.Items.Add(Me.nbiSummary)
        Me.nbiGroupData.ItemLinks.Add(Me.nbiSummary)
        Me.nbiPivot.Caption = "Pivot"
        Me.NavBarControlMain.Items.Add(Me.nbiPivot)
        Me.nbiGroupData.ItemLinks.Add(Me.nbiPivot)
        Me.nbiTotals.Caption = "Totals"
        Me.NavBarControlMain.Items.Add(Me.nbiTotals)
        Me.nbiGroupData.ItemLinks.Add(Me.nbiTotals)
        Me.nbiCharting.Caption = "Charting"
        Me.NavBarControlMain.Items.Add(Me.nbiCharting)
        Me.nbiGroupData.ItemLinks.Add(Me.nbiCharting)
        Me.nbiGroupLegacy.Caption = "Legacy"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupLegacy)
        Me.nbiAddOns.Caption = "Add Ons"
        Me.NavBarControlMain.Items.Add(Me.nbiAddOns)
        Me.nbiGroupLegacy.ItemLinks.Add(Me.nbiAddOns)
        Me.nbiFormulas.Caption = "Formulas"
        Me.NavBarControlMain.Items.Add(Me.nbiFormulas)
        Me.nbiGroupLegacy.ItemLinks.Add(Me.nbiFormulas)
        Me.nbiGroupTools.Caption = "Tools"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupTools)
        Me.nbiNotes.Caption = "Notes"
        Me.NavBarControlMain.Items.Add(Me.nbiNotes)
        Me.nbiGroupTools.ItemLinks.Add(Me.nbiNotes)
        Me.NavigationFrameMain.Name = "NavigationFrameMain"
        Me.NavPageTablesAndFields.Name = "NavPageTablesAndFields"
        Me.NavPageTablesAndFields.Caption = "Tables And Fields"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageTablesAndFields)
        Me.splitContainerTablesFields.Name = "splitContainerTablesFields"
        Me.splitContainerTablesFields.Dock = DockStyle.Fill
        Me.NavPageTablesAndFields.Controls.Add(Me.splitContainerTablesFields)
        Me.gridFormulas.Name = "gridFormulas"
        Me.gridFormulas.Dock = DockStyle.Fill
        Me.gridFormulas.Visible = False
        Me.splitContainerTablesFields.Panel1.Controls.Add(Me.gridFormulas)
        Me.gridFormulas.MainView = Me.GridView4
        Me.gridFormulas.ViewCollection.Add(Me.GridView4)
        Me.TreeListColumn1.Caption = "Tables/Fields"
        Me.TreeListColumn1.FieldName = "Tables"
        Me.TreeListColumn1.Visible = True
        Me.lstReportFields.Name = "lstReportFields"
        Me.lstReportFields.Dock = DockStyle.Fill
        Me.splitContainerTablesFields.Panel2.Controls.Add(Me.lstReportFields)
        Me.NavPageFSGS.Name = "NavPageFSGS"
        Me.NavPageFSGS.Caption = "FSGS"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageFSGS)
        Me.NavPageLinking.Name = "NavPageLinking"
        Me.NavPageLinking.Caption = "Linking"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageLinking)
        Me.pnlLinkingLegend.Name = "pnlLinkingLegend"
        Me.pnlLinkingLegend.Dock = DockStyle.Top
        Me.LabelControl49.Name = "LabelControl49"
        Me.LabelControl49.Dock = DockStyle.Top
        Me.pnlLinkingLegend.Controls.Add(Me.LabelControl49)
        Me.LabelControl48.Name = "LabelControl48"
        Me.LabelControl48.Dock = DockStyle.Top
        Me.pnlLinkingLegend.Controls.Add(Me.LabelControl48)
        Me.LabelControl47.Name = "LabelControl47"
        Me.LabelControl47.Dock = DockStyle.Top
        Me.pnlLinkingLegend.Controls.Add(Me.LabelControl47)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Dock = DockStyle.Top
        Me.pnlLinkingLegend.Controls.Add(Me.LabelControl2)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Dock = DockStyle.Fill
        Me.pnlLinkingLegend.Controls.Add(Me.PictureBox3)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Dock = DockStyle.Fill
        Me.pnlLinkingLegend.Controls.Add(Me.PictureBox2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Dock = DockStyle.Fill
        Me.pnlLinkingLegend.Controls.Add(Me.PictureBox1)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Dock = DockStyle.Fill
        Me.pnlLinkingLegend.Controls.Add(Me.PictureBox4)
        Me.btnResetSize.Caption = "Reset Size"
        Me.l.Items.Add(Me.btnResetSize)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnResetSize)
        Me.btnFilterGreaterThan.Caption = "Filter Greater Than"
        Me.l.Items.Add(Me.btnFilterGreaterThan)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnFilterGreaterThan)
        Me.btnFilterGreaterThanOrEqual.Caption = "Filter Greater Than Or Equal"
        Me.l.Items.Add(Me.btnFilterGreaterThanOrEqual)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnFilterGreaterThanOrEqual)
        Me.btnFilterLessThan.Caption = "Filter Less Than"
        Me.l.Items.Add(Me.btnFilterLessThan)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnFilterLessThan)
        Me.btnFilterLessThanOrEqual.Caption = "Filter Less Than Or Equal"
        Me.l.Items.Add(Me.btnFilterLessThanOrEqual)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnFilterLessThanOrEqual)
        Me.BtnFilterNotEqual.Caption = "Filter Not Equal"
        Me.l.Items.Add(Me.BtnFilterNotEqual)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnFilterNotEqual)
        Me.btnFilterEqual.Caption = "Filter Equal"
        Me.l.Items.Add(Me.btnFilterEqual)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnFilterEqual)
        Me.btnEditFilter.Caption = "Edit Filter"
        Me.l.Items.Add(Me.btnEditFilter)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnEditFilter)
        Me.btnAdvancedFiltering.Caption = "Advanced Filtering"
        Me.l.Items.Add(Me.btnAdvancedFiltering)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAdvancedFiltering)
        Me.btnAddColumnDetails.Caption = "Add Column Details"
        Me.l.Items.Add(Me.btnAddColumnDetails)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnAddColumnDetails)
        Me.btnExportDetailsXLSX.Caption = "Export Details XLSX"
        Me.l.Items.Add(Me.btnExportDetailsXLSX)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportDetailsXLSX)
        Me.btnExportDetailsXLS.Caption = "Export Details XLS"
        Me.l.Items.Add(Me.btnExportDetailsXLS)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportDetailsXLS)
        Me.btnExportDetailsRTF.Caption = "Export Details RTF"
        Me.l.Items.Add(Me.btnExportDetailsRTF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportDetailsRTF)
        Me.btnExportSummaryPDF.Caption = "Export Summary PDF"
        Me.l.Items.Add(Me.btnExportSummaryPDF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryPDF)
        Me.btnExportSummaryHTML.Caption = "Export Summary HTML"
        Me.l.Items.Add(Me.btnExportSummaryHTML)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryHTML)
        Me.btnExportSummaryCSV.Caption = "Export Summary CSV"
        Me.l.Items.Add(Me.btnExportSummaryCSV)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryCSV)
        Me.btnExportSummaryXLSX.Caption = "Export Summary XLSX"
        Me.l.Items.Add(Me.btnExportSummaryXLSX)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryXLSX)
        Me.btnExportSummaryXLS.Caption = "Export Summary XLS"
        Me.l.Items.Add(Me.btnExportSummaryXLS)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryXLS)
        Me.btnExportSummaryRTF.Caption = "Export Summary RTF"
        Me.l.Items.Add(Me.btnExportSummaryRTF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportSummaryRTF)
        Me.btnExportChartXLSX.Caption = "Export Chart XLSX"
        Me.l.Items.Add(Me.btnExportChartXLSX)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartXLSX)
        Me.btnExportChartPDF.Caption = "Export Chart PDF"
        Me.l.Items.Add(Me.btnExportChartPDF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartPDF)
        Me.btnExportChartHTML.Caption = "Export Chart HTML"
        Me.l.Items.Add(Me.btnExportChartHTML)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartHTML)
        Me.btnExportChartImage.Caption = "Export Chart Image"
        Me.l.Items.Add(Me.btnExportChartImage)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartImage)
        Me.btnExportChartXLS.Caption = "Export Chart XLS"
        Me.l.Items.Add(Me.btnExportChartXLS)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartXLS)
        Me.btnExportChartRTF.Caption = "Export Chart RTF"
        Me.l.Items.Add(Me.btnExportChartRTF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportChartRTF)
        Me.btnMainPrintList.Caption = "Main Print List"
        Me.l.Items.Add(Me.btnMainPrintList)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnMainPrintList)
        Me.btnPrintDetails.Caption = "Print Details"
        Me.l.Items.Add(Me.btnPrintDetails)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnPrintDetails)
        Me.btnPrintSummary.Caption = "Print Summary"
        Me.l.Items.Add(Me.btnPrintSummary)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnPrintSummary)
        Me.btnPrintChart.Caption = "Print Chart"
        Me.l.Items.Add(Me.btnPrintChart)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnPrintChart)
        Me.menuDetailsExport.Caption = "Details Export"
        Me.l.Items.Add(Me.menuDetailsExport)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.menuDetailsExport)
        Me.menuSummaryExport.Caption = "Summary Export"
        Me.l.Items.Add(Me.menuSummaryExport)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.menuSummaryExport)
        Me.menuPivotExport.Caption = "Pivot Export"
        Me.l.Items.Add(Me.menuPivotExport)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.menuPivotExport)
        Me.btnExportPivotPDF.Caption = "Export Pivot PDF"
        Me.l.Items.Add(Me.btnExportPivotPDF)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportPivotPDF)
        Me.btnExportPivotHTML.Caption = "Export Pivot HTML"
        Me.l.Items.Add(Me.btnExportPivotHTML)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportPivotHTML)
        Me.btnExportPivotCSV.Caption = "Export Pivot CSV"
        Me.l.Items.Add(Me.btnExportPivotCSV)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.btnExportPivotCSV)
        Me.MenuGridTextAlign.Caption = "Grid Text Align"
        Me.l.Items.Add(Me.MenuGridTextAlign)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.MenuGridTextAlign)
        Me.BtnAlignLeft.Caption = "Align Left"
        Me.l.Items.Add(Me.BtnAlignLeft)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnAlignLeft)
        Me.BtnAlignRight.Caption = "Align Right"
        Me.l.Items.Add(Me.BtnAlignRight)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnAlignRight)
        Me.MenuGridTime.Caption = "Grid Time"
        Me.l.Items.Add(Me.MenuGridTime)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.MenuGridTime)
        Me.BtnTime1.Caption = "Time1"
        Me.l.Items.Add(Me.BtnTime1)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnTime1)
        Me.BtnTime2.Caption = "Time2"
        Me.l.Items.Add(Me.BtnTime2)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnTime2)
        Me.BtnTime3.Caption = "Time3"
        Me.l.Items.Add(Me.BtnTime3)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnTime3)
        Me.BtnText.Caption = "Text"
        Me.l.Items.Add(Me.BtnText)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnText)
        Me.BtnNone.Caption = "None"
        Me.l.Items.Add(Me.BtnNone)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnNone)
        Me.MenuFormatColumnSummary.Caption = "Format Column Summary"
        Me.l.Items.Add(Me.MenuFormatColumnSummary)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.MenuFormatColumnSummary)
        Me.MenuFormatColumnDetails.Caption = "Format Column Details"
        Me.l.Items.Add(Me.MenuFormatColumnDetails)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.MenuFormatColumnDetails)
        Me.BtnRenameGrid.Caption = "Rename Grid"
        Me.l.Items.Add(Me.BtnRenameGrid)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnRenameGrid)
        Me.lblSelectedGrid.Caption = "Selected Grid"
        Me.l.Items.Add(Me.lblSelectedGrid)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.lblSelectedGrid)
        Me.BtnAlignCenter.Caption = "Align Center"
        Me.l.Items.Add(Me.BtnAlignCenter)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.BtnAlignCenter)
        Me.nbiViewOfViews.Caption = "View Of Views"
        Me.NavBarControlMain.Items.Add(Me.nbiViewOfViews)
        Me.nbiGroupTools.ItemLinks.Add(Me.nbiViewOfViews)
        Me.NavPageViewOfViews.Name = "NavPageViewOfViews"
        Me.NavPageViewOfViews.Caption = "View Of Views"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageViewOfViews)
        Me.PanelVoVs.Name = "PanelVoVs"
        Me.PanelVoVs.Dock = DockStyle.Fill
        Me.NavPageViewOfViews.Controls.Add(Me.PanelVoVs)
        Me.PnlVoVGrids.Name = "PnlVoVGrids"
        Me.PnlVoVGrids.Dock = DockStyle.Right
        Me.PnlVoVGrids.Width = 200
        Me.NavPageViewOfViews.Controls.Add(Me.PnlVoVGrids)
        Me.PropertyGridView.Name = "PropertyGridView"
        Me.PropertyGridView.Dock = DockStyle.Fill
        Me.PnlVoVGrids.Controls.Add(Me.PropertyGridView)
        Me.PropertyGridDescView.Name = "PropertyGridDescView"
        Me.PropertyGridDescView.Dock = DockStyle.Bottom
        Me.PnlVoVGrids.Controls.Add(Me.PropertyGridDescView)
        Me.PropertyGridDescVoV.Name = "PropertyGridDescVoV"
        Me.PropertyGridDescVoV.Dock = DockStyle.Top
        Me.PnlVoVGrids.Controls.Add(Me.PropertyGridDescVoV)
        Me.PropertyGridVoV.Name = "PropertyGridVoV"
        Me.PropertyGridVoV.Dock = DockStyle.Top
        Me.PropertyGridVoV.Height = 100
        Me.PnlVoVGrids.Controls.Add(Me.PropertyGridVoV)
        Me.BtnAddVoVView.Name = "BtnAddVoVView"
        Me.BtnAddVoVView.Dock = DockStyle.Top
        Me.BtnAddVoVView.Text = "Add Vo VView"
        Me.PnlVoVGrids.Controls.Add(Me.BtnAddVoVView)
        Me.BtnClearVoVLinks.Name = "BtnClearVoVLinks"
        Me.BtnClearVoVLinks.Dock = DockStyle.Bottom
        Me.BtnClearVoVLinks.Text = "Clear Vo VLinks"
        Me.PanelVoVs.Controls.Add(Me.BtnClearVoVLinks)
        Me.PropertyGridSettings.Name = "PropertyGridSettings"
        Me.PropertyGridSettings.Dock = DockStyle.Fill
        Me.NavPageSettings.Controls.Add(Me.PropertyGridSettings)
        Me.PropertyDescriptionSettings.Name = "PropertyDescriptionSettings"
        Me.PropertyDescriptionSettings.Dock = DockStyle.Bottom
        Me.NavPageSettings.Controls.Add(Me.PropertyDescriptionSettings)
        Me.ChkAlternateRowColors.Caption = "Alternate Row Colors"
        Me.l.Items.Add(Me.ChkAlternateRowColors)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.ChkAlternateRowColors)
        Me.CpEvenRows.Caption = "Cp Even Rows"
        Me.l.Items.Add(Me.CpEvenRows)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.CpEvenRows)
        Me.l.RepositoryItems.Add(Me.RepositoryItemColorPickEdit1)
        Me.CpOddRows.Caption = "Cp Odd Rows"
        Me.l.Items.Add(Me.CpOddRows)
        Me.rbnPageGroupRestAbort.ItemLinks.Add(Me.CpOddRows)
        Me.l.RepositoryItems.Add(Me.RepositoryItemColorPickEdit2)
        Me.RbnPageGridRows.Name = "RbnPageGridRows"
        Me.RbnPageGridRows.Text = "Page Grid Rows"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGridRows)
        Me.DatabaseRibbonPage.Name = "DatabaseRibbonPage"
        Me.DatabaseRibbonPage.Text = "Database"
        Me.l.Pages.Add(Me.DatabaseRibbonPage)
        Me.RibbonPageGroupConnections.Name = "RibbonPageGroupConnections"
        Me.RibbonPageGroupConnections.Text = "Connections"
        Me.DatabaseRibbonPage.Groups.Add(Me.RibbonPageGroupConnections)
        Me.BtnOpenConnection.Caption = "Open Connection"
        Me.l.Items.Add(Me.BtnOpenConnection)
        Me.RibbonPageGroupConnections.ItemLinks.Add(Me.BtnOpenConnection)
        Me.BtnNewConnection.Caption = "New Connection"
        Me.l.Items.Add(Me.BtnNewConnection)
        Me.RibbonPageGroupConnections.ItemLinks.Add(Me.BtnNewConnection)
        Me.BtnLoadAllConnections.Caption = "Load All Connections"
        Me.l.Items.Add(Me.BtnLoadAllConnections)
        Me.RibbonPageGroupConnections.ItemLinks.Add(Me.BtnLoadAllConnections)
        Me.BtnSnapshot.Caption = "Snapshot"
        Me.l.Items.Add(Me.BtnSnapshot)
        Me.RibbonPageGroupConnections.ItemLinks.Add(Me.BtnSnapshot)
        Me.RibbonPageGroupDataWarehouse.Name = "RibbonPageGroupDataWarehouse"
        Me.RibbonPageGroupDataWarehouse.Text = "Data Warehouse"
        Me.DatabaseRibbonPage.Groups.Add(Me.RibbonPageGroupDataWarehouse)
        Me.BtnDisconnect.Caption = "Disconnect"
        Me.l.Items.Add(Me.BtnDisconnect)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.BtnDisconnect)
        Me.BtnAddFavorite.Caption = "Add Favorite"
        Me.l.Items.Add(Me.BtnAddFavorite)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.BtnAddFavorite)
        Me.btnExportPivotXLSX.Caption = "Export Pivot XLSX"
        Me.l.Items.Add(Me.btnExportPivotXLSX)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnExportPivotXLSX)
        Me.btnExportPivotXLS.Caption = "Export Pivot XLS"
        Me.l.Items.Add(Me.btnExportPivotXLS)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnExportPivotXLS)
        Me.btnExportPivotRTF.Caption = "Export Pivot RTF"
        Me.l.Items.Add(Me.btnExportPivotRTF)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnExportPivotRTF)
        Me.menuChartExport.Caption = "Chart Export"
        Me.l.Items.Add(Me.menuChartExport)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.menuChartExport)
        Me.btnEditExpression.Caption = "Edit Expression"
        Me.l.Items.Add(Me.btnEditExpression)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnEditExpression)
        Me.btnAddColumnSummary.Caption = "Add Column Summary"
        Me.l.Items.Add(Me.btnAddColumnSummary)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnAddColumnSummary)
        Me.btnEditExpressionSummary.Caption = "Edit Expression Summary"
        Me.l.Items.Add(Me.btnEditExpressionSummary)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnEditExpressionSummary)
        Me.chkEnableGroupFooterDetails.Caption = "Enable Group Footer Details"
        Me.l.Items.Add(Me.chkEnableGroupFooterDetails)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.chkEnableGroupFooterDetails)
        Me.btnExportGauge.Caption = "Export Gauge"
        Me.l.Items.Add(Me.btnExportGauge)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnExportGauge)
        Me.btnDecimalType.Caption = "Decimal Type"
        Me.l.Items.Add(Me.btnDecimalType)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnDecimalType)
        Me.msExpressionDataType.Caption = "ms Expression Data Type"
        Me.l.Items.Add(Me.msExpressionDataType)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.msExpressionDataType)
        Me.btnIntegerType.Caption = "Integer Type"
        Me.l.Items.Add(Me.btnIntegerType)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnIntegerType)
        Me.btnBooleanType.Caption = "Boolean Type"
        Me.l.Items.Add(Me.btnBooleanType)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnBooleanType)
        Me.btnDateTimeType.Caption = "Date Time Type"
        Me.l.Items.Add(Me.btnDateTimeType)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnDateTimeType)
        Me.btnClearGridMemory.Caption = "Clear Grid Memory"
        Me.l.Items.Add(Me.btnClearGridMemory)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnClearGridMemory)
        Me.btnQuickAutoScheduleSetup.Caption = "Quick Auto Schedule Setup"
        Me.l.Items.Add(Me.btnQuickAutoScheduleSetup)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnQuickAutoScheduleSetup)
        Me.btnRemoveUnboundColumn.Caption = "Remove Unbound Column"
        Me.l.Items.Add(Me.btnRemoveUnboundColumn)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnRemoveUnboundColumn)
        Me.btnSummaryRemoveUnboundColumn.Caption = "Summary Remove Unbound Column"
        Me.l.Items.Add(Me.btnSummaryRemoveUnboundColumn)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnSummaryRemoveUnboundColumn)
        Me.MenuFormatColumnPivot.Caption = "Format Column Pivot"
        Me.l.Items.Add(Me.MenuFormatColumnPivot)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.MenuFormatColumnPivot)
        Me.btnPivotDateOption3.Caption = "Pivot Date Option3"
        Me.l.Items.Add(Me.btnPivotDateOption3)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotDateOption3)
        Me.btnPivotDateOption4.Caption = "Pivot Date Option4"
        Me.l.Items.Add(Me.btnPivotDateOption4)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotDateOption4)
        Me.btnPivotDateOption5.Caption = "Pivot Date Option5"
        Me.l.Items.Add(Me.btnPivotDateOption5)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotDateOption5)
        Me.btnPivotDateOption6.Caption = "Pivot Date Option6"
        Me.l.Items.Add(Me.btnPivotDateOption6)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotDateOption6)
        Me.btnPivotAlignOption1.Caption = "Pivot Align Option1"
        Me.l.Items.Add(Me.btnPivotAlignOption1)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotAlignOption1)
        Me.btnPivotAlignOption2.Caption = "Pivot Align Option2"
        Me.l.Items.Add(Me.btnPivotAlignOption2)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotAlignOption2)
        Me.btnPivotSum.Caption = "Pivot Sum"
        Me.l.Items.Add(Me.btnPivotSum)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotSum)
        Me.btnPivotCount.Caption = "Pivot Count"
        Me.l.Items.Add(Me.btnPivotCount)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotCount)
        Me.btnPivotAVG.Caption = "Pivot AVG"
        Me.l.Items.Add(Me.btnPivotAVG)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotAVG)
        Me.btnPivotMax.Caption = "Pivot Max"
        Me.l.Items.Add(Me.btnPivotMax)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotMax)
        Me.btnPivotMIN.Caption = "Pivot MIN"
        Me.l.Items.Add(Me.btnPivotMIN)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotMIN)
        Me.btnPivotPreview.Caption = "Pivot Preview"
        Me.l.Items.Add(Me.btnPivotPreview)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnPivotPreview)
        Me.btnHidePivotFilter.Caption = "Hide Pivot Filter"
        Me.l.Items.Add(Me.btnHidePivotFilter)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnHidePivotFilter)
        Me.btnAddUnboundField.Caption = "Add Unbound Field"
        Me.l.Items.Add(Me.btnAddUnboundField)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnAddUnboundField)
        Me.btnEditFields.Caption = "Edit Fields"
        Me.l.Items.Add(Me.btnEditFields)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnEditFields)
        Me.btnReloadFields.Caption = "Reload Fields"
        Me.l.Items.Add(Me.btnReloadFields)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnReloadFields)
        Me.btnEnableGroupFooterSummary.Caption = "Enable Group Footer Summary"
        Me.l.Items.Add(Me.btnEnableGroupFooterSummary)
        Me.RibbonPageGroupDataWarehouse.ItemLinks.Add(Me.btnEnableGroupFooterSummary)
        Me.RbnPageGroupService.Name = "RbnPageGroupService"
        Me.RbnPageGroupService.Text = "Service"
        Me.RbnPageASService.Groups.Add(Me.RbnPageGroupService)
        Me.PanelControl11.Name = "PanelControl11"
        Me.PanelControl11.Dock = DockStyle.Top
        Me.NavPageViewOfViews.Controls.Add(Me.PanelControl11)
        Me.NbiGlobalOptions.Caption = "Global Options"
        Me.NavBarControlMain.Items.Add(Me.NbiGlobalOptions)
        Me.NbiServiceOptions.Caption = "Service Options"
        Me.NavBarControlMain.Items.Add(Me.NbiServiceOptions)
        Me.NavPageGlobalSettings.Name = "NavPageGlobalSettings"
        Me.NavPageGlobalSettings.Caption = "Global Settings"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageGlobalSettings)
        Me.PropertyGridGlobalSettings.Name = "PropertyGridGlobalSettings"
        Me.PropertyGridGlobalSettings.Dock = DockStyle.Fill
        Me.NavPageGlobalSettings.Controls.Add(Me.PropertyGridGlobalSettings)
        Me.NavPageServiceSettings.Name = "NavPageServiceSettings"
        Me.NavPageServiceSettings.Caption = "Service Settings"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageServiceSettings)
        Me.PropertyGridServiceSettings.Name = "PropertyGridServiceSettings"
        Me.PropertyGridServiceSettings.Dock = DockStyle.Fill
        Me.NavPageServiceSettings.Controls.Add(Me.PropertyGridServiceSettings)
        Me.BtnCreateServiceOptions.Name = "BtnCreateServiceOptions"
        Me.BtnCreateServiceOptions.Dock = DockStyle.Top
        Me.BtnCreateServiceOptions.Text = "Create Service Options"
        Me.NavPageServiceSettings.Controls.Add(Me.BtnCreateServiceOptions)
        Me.BtnCreateGlobalOptions.Name = "BtnCreateGlobalOptions"
        Me.BtnCreateGlobalOptions.Dock = DockStyle.Top
        Me.BtnCreateGlobalOptions.Text = "Create Global Options"
        Me.NavPageGlobalSettings.Controls.Add(Me.BtnCreateGlobalOptions)
        Me.BtnStartService.Caption = "Start Service"
        Me.l.Items.Add(Me.BtnStartService)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnStartService)
        Me.BtnStopService.Caption = "Stop Service"
        Me.l.Items.Add(Me.BtnStopService)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnStopService)
        Me.BtnRestartService.Caption = "Restart Service"
        Me.l.Items.Add(Me.BtnRestartService)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnRestartService)
        Me.XtraTabPage4.Name = "XtraTabPage4"
        Me.XtraTabPage4.Text = "Xtra Tab Page4"
        Me.TabLogs.TabPages.Add(Me.XtraTabPage4)
        Me.GridServiceLogs.Name = "GridServiceLogs"
        Me.GridServiceLogs.Dock = DockStyle.Fill
        Me.XtraTabPage4.Controls.Add(Me.GridServiceLogs)
        Me.GridServiceLogs.MainView = Me.GridView9
        Me.GridServiceLogs.ViewCollection.Add(Me.GridView9)
        Me.GridServiceLogs.ViewCollection.Add(Me.CardView6)
        Me.BtnCalendarDetail.Caption = "Calendar Detail"
        Me.l.Items.Add(Me.BtnCalendarDetail)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnCalendarDetail)
        Me.BtnExportTogether.Caption = "Export Together"
        Me.l.Items.Add(Me.BtnExportTogether)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnExportTogether)
        Me.BtnShowUsers.Caption = "Show Users"
        Me.l.Items.Add(Me.BtnShowUsers)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnShowUsers)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Dock = DockStyle.Fill
        Me.XtraTabPage4.Controls.Add(Me.PictureBox5)
        Me.LabelControl16.Name = "LabelControl16"
        Me.LabelControl16.Dock = DockStyle.Top
        Me.XtraTabPage4.Controls.Add(Me.LabelControl16)
        Me.BtnAddJSONFile.Caption = "Add JSONFile"
        Me.l.Items.Add(Me.BtnAddJSONFile)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnAddJSONFile)
        Me.BtnOpenWR.Caption = "Open WR"
        Me.l.Items.Add(Me.BtnOpenWR)
        Me.RbnPageGroupService.ItemLinks.Add(Me.BtnOpenWR)
        Me.QuaneVoRibbonPage.Name = "QuaneVoRibbonPage"
        Me.QuaneVoRibbonPage.Text = "Quane Vo"
        Me.l.Pages.Add(Me.QuaneVoRibbonPage)
        Me.RibbonPageGroup2.Name = "RibbonPageGroup2"
        Me.RibbonPageGroup2.Text = "2"
        Me.QuaneVoRibbonPage.Groups.Add(Me.RibbonPageGroup2)
        Me.BtnPublishWR.Caption = "Publish WR"
        Me.l.Items.Add(Me.BtnPublishWR)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnPublishWR)
        Me.BtnSaveWR.Caption = "Save WR"
        Me.l.Items.Add(Me.BtnSaveWR)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnSaveWR)
        Me.BtnBatchConvertFR.Caption = "Batch Convert FR"
        Me.l.Items.Add(Me.BtnBatchConvertFR)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnBatchConvertFR)
        Me.BtnWROpenCompleted.Caption = "WROpen Completed"
        Me.l.Items.Add(Me.BtnWROpenCompleted)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnWROpenCompleted)
        Me.BtnWRAppSettings.Caption = "WRApp Settings"
        Me.l.Items.Add(Me.BtnWRAppSettings)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnWRAppSettings)
        Me.BsbItemRanges.Caption = "Item Ranges"
        Me.l.Items.Add(Me.BsbItemRanges)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BsbItemRanges)
        Me.BtnAtXQuarterYYearsAgo.Caption = "At XQuarter YYears Ago"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsAgo)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsAgo)
        Me.BtnAtXQuarterYYearsOut.Caption = "At XQuarter YYears Out"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsOut)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsOut)
        Me.BsbItemSingleValues.Caption = "Item Single Values"
        Me.l.Items.Add(Me.BsbItemSingleValues)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BsbItemSingleValues)
        Me.BtnAtXQuarterYYearsAgoStartDate.Caption = "At XQuarter YYears Ago Start Date"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsAgoStartDate)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsAgoStartDate)
        Me.BtnAtXQuarterYYearsAgoEndDate.Caption = "At XQuarter YYears Ago End Date"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsAgoEndDate)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsAgoEndDate)
        Me.BtnAtXQuarterYYearsOutStartDate.Caption = "At XQuarter YYears Out Start Date"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsOutStartDate)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsOutStartDate)
        Me.BtnAtXQuarterYYearsOutEndDate.Caption = "At XQuarter YYears Out End Date"
        Me.l.Items.Add(Me.BtnAtXQuarterYYearsOutEndDate)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXQuarterYYearsOutEndDate)
        Me.BtnAtXMonthsAgoStartDate.Caption = "At XMonths Ago Start Date"
        Me.l.Items.Add(Me.BtnAtXMonthsAgoStartDate)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BtnAtXMonthsAgoStartDate)
        Me.chkUseSummaryTotals.Caption = "Use Summary Totals"
        Me.l.Items.Add(Me.chkUseSummaryTotals)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.chkUseSummaryTotals)
        Me.btnEditGridExpressions.Caption = "Edit Grid Expressions"
        Me.l.Items.Add(Me.btnEditGridExpressions)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnEditGridExpressions)
        Me.MainMenuHome.Caption = "Main Menu Home"
        Me.l.Items.Add(Me.MainMenuHome)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuHome)
        Me.MainMenuFile.Caption = "Main Menu File"
        Me.l.Items.Add(Me.MainMenuFile)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuFile)
        Me.BarStaticItem1.Caption = "Static Item1"
        Me.l.Items.Add(Me.BarStaticItem1)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarStaticItem1)
        Me.MainMenuRunQuery.Caption = "Main Menu Run Query"
        Me.l.Items.Add(Me.MainMenuRunQuery)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuRunQuery)
        Me.MainMenuAdvanced.Caption = "Main Menu Advanced"
        Me.l.Items.Add(Me.MainMenuAdvanced)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuAdvanced)
        Me.MainMenuAutoScheduler.Caption = "Main Menu Auto Scheduler"
        Me.l.Items.Add(Me.MainMenuAutoScheduler)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuAutoScheduler)
        Me.MainMenuOptions.Caption = "Main Menu Options"
        Me.l.Items.Add(Me.MainMenuOptions)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuOptions)
        Me.MainMenuSystem.Caption = "Main Menu System"
        Me.l.Items.Add(Me.MainMenuSystem)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSystem)
        Me.MainMenuTablesOrViews.Caption = "Main Menu Tables Or Views"
        Me.l.Items.Add(Me.MainMenuTablesOrViews)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuTablesOrViews)
        Me.MainMenuMMOptions.Caption = "Main Menu MMOptions"
        Me.l.Items.Add(Me.MainMenuMMOptions)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuMMOptions)
        Me.MainMenuViewOptions.Caption = "Main Menu View Options"
        Me.l.Items.Add(Me.MainMenuViewOptions)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuViewOptions)
        Me.MainMenuExportPrint.Caption = "Main Menu Export Print"
        Me.l.Items.Add(Me.MainMenuExportPrint)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuExportPrint)
        Me.BarSubItem34.Caption = "Sub Item34"
        Me.l.Items.Add(Me.BarSubItem34)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarSubItem34)
        Me.BarSubItem35.Caption = "Sub Item35"
        Me.l.Items.Add(Me.BarSubItem35)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarSubItem35)
        Me.BarSubItemLegacyExport.Caption = "Sub Item Legacy Export"
        Me.l.Items.Add(Me.BarSubItemLegacyExport)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarSubItemLegacyExport)
        Me.MainMenuHelp.Caption = "Main Menu Help"
        Me.l.Items.Add(Me.MainMenuHelp)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuHelp)
        Me.MainMenuSkins.Caption = "Main Menu Skins"
        Me.l.Items.Add(Me.MainMenuSkins)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSkins)
        Me.btneditexpressiondatatype.Caption = "btneditexpressiondatatype"
        Me.l.Items.Add(Me.btneditexpressiondatatype)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btneditexpressiondatatype)
        Me.SummaryMenuDataType.Caption = "Summary Menu Data Type"
        Me.l.Items.Add(Me.SummaryMenuDataType)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.SummaryMenuDataType)
        Me.btnSummaryDecimalType.Caption = "Summary Decimal Type"
        Me.l.Items.Add(Me.btnSummaryDecimalType)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnSummaryDecimalType)
        Me.btnSummaryIntegerType.Caption = "Summary Integer Type"
        Me.l.Items.Add(Me.btnSummaryIntegerType)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnSummaryIntegerType)
        Me.btnSummaryBooleanType.Caption = "Summary Boolean Type"
        Me.l.Items.Add(Me.btnSummaryBooleanType)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnSummaryBooleanType)
        Me.btnSummaryDateTimeType.Caption = "Summary Date Time Type"
        Me.l.Items.Add(Me.btnSummaryDateTimeType)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnSummaryDateTimeType)
        Me.tssMasterJobName.Caption = "tss Master Job Name"
        Me.l.Items.Add(Me.tssMasterJobName)
        Me.RibbonStatusBar.ItemLinks.Add(Me.tssMasterJobName)
        Me.btnReleaseNotes.Caption = "Release Notes"
        Me.l.Items.Add(Me.btnReleaseNotes)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnReleaseNotes)
        Me.btnUpdateNow.Caption = "Update Now"
        Me.l.Items.Add(Me.btnUpdateNow)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnUpdateNow)
        Me.chkExpandableExcelGroups.Caption = "Expandable Excel Groups"
        Me.l.Items.Add(Me.chkExpandableExcelGroups)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.chkExpandableExcelGroups)
        Me.BarButtonItem2.Caption = "Button Item2"
        Me.l.Items.Add(Me.BarButtonItem2)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem2)
        Me.editItemArgument.Caption = "edit Item Argument"
        Me.l.Items.Add(Me.editItemArgument)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.editItemArgument)
        Me.l.RepositoryItems.Add(Me.cmbArgument)
        Me.editItemValue.Caption = "edit Item Value"
        Me.l.Items.Add(Me.editItemValue)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.editItemValue)
        Me.l.RepositoryItems.Add(Me.cmbValue)
        Me.btnApplyToolTipFormat.Caption = "Apply Tool Tip Format"
        Me.l.Items.Add(Me.btnApplyToolTipFormat)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnApplyToolTipFormat)
        Me.editItemSeries.Caption = "edit Item Series"
        Me.l.Items.Add(Me.editItemSeries)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.editItemSeries)
        Me.l.RepositoryItems.Add(Me.cmbSeries)
        Me.BarButtonItem1.Caption = "Button Item1"
        Me.l.Items.Add(Me.BarButtonItem1)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem1)
        Me.chkUseSummaryData.Caption = "Use Summary Data"
        Me.l.Items.Add(Me.chkUseSummaryData)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.chkUseSummaryData)
        Me.chkEmbedExpressions.Caption = "Embed Expressions"
        Me.l.Items.Add(Me.chkEmbedExpressions)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.chkEmbedExpressions)
        Me.categoryCharting.Text = "category Charting"
        Me.l.PageCategories.Add(Me.categoryCharting)
        Me.UpdateCategory.Text = "Update Category"
        Me.UpdateCategory.Visible = False
        Me.l.PageCategories.Add(Me.UpdateCategory)
        Me.homeRibbonPage.Name = "homeRibbonPage"
        Me.homeRibbonPage.Text = "home"
        Me.l.Pages.Add(Me.homeRibbonPage)
        Me.fileRibbonPageGroup.Name = "fileRibbonPageGroup"
        Me.fileRibbonPageGroup.Text = "file"
        Me.homeRibbonPage.Groups.Add(Me.fileRibbonPageGroup)
        Me.rbnExecuteView.Name = "rbnExecuteView"
        Me.rbnExecuteView.Text = "Execute View"
        Me.homeRibbonPage.Groups.Add(Me.rbnExecuteView)
        Me.rbnCreate.Name = "rbnCreate"
        Me.rbnCreate.Text = "Create"
        Me.homeRibbonPage.Groups.Add(Me.rbnCreate)
        Me.rbnAutoScheduler.Name = "rbnAutoScheduler"
        Me.rbnAutoScheduler.Text = "Auto Scheduler"
        Me.homeRibbonPage.Groups.Add(Me.rbnAutoScheduler)
        Me.rbnOptions.Name = "rbnOptions"
        Me.rbnOptions.Text = "Options"
        Me.l.Pages.Add(Me.rbnOptions)
        Me.rbnMMOptions.Name = "rbnMMOptions"
        Me.rbnMMOptions.Text = "MMOptions"
        Me.rbnOptions.Groups.Add(Me.rbnMMOptions)
        Me.rbnGroupingOptions.Name = "rbnGroupingOptions"
        Me.rbnGroupingOptions.Text = "rbning Options"
        Me.rbnOptions.Groups.Add(Me.rbnGroupingOptions)
        Me.rbnExport.Name = "rbnExport"
        Me.rbnExport.Text = "Export"
        Me.l.Pages.Add(Me.rbnExport)
        Me.ribbonPageExportNoPreview.Name = "ribbonPageExportNoPreview"
        Me.ribbonPageExportNoPreview.Text = "Page Export No Preview"
        Me.rbnExport.Groups.Add(Me.ribbonPageExportNoPreview)
        Me.ribbonPageExportPrint.Name = "ribbonPageExportPrint"
        Me.ribbonPageExportPrint.Text = "Page Export Print"
        Me.rbnExport.Groups.Add(Me.ribbonPageExportPrint)
        Me.helpRibbonPage.Name = "helpRibbonPage"
        Me.helpRibbonPage.Text = "help"
        Me.l.Pages.Add(Me.helpRibbonPage)
        Me.helpRibbonPageGroup.Name = "helpRibbonPageGroup"
        Me.helpRibbonPageGroup.Text = "help"
        Me.helpRibbonPage.Groups.Add(Me.helpRibbonPageGroup)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit1)
        Me.l.RepositoryItems.Add(Me.cmbGaugeValues)
        Me.l.RepositoryItems.Add(Me.TxtDatawarehouseDetailsTable)
        Me.EditItemDatawarehouseSummaryConnection.Caption = "Edit Item Datawarehouse Summary Connection"
        Me.EditItemDatawarehouseSummaryConnection.Edit = Me.CmbDatawarehouseSummaryConnection
        Me.l.Items.Add(Me.EditItemDatawarehouseSummaryConnection)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.EditItemDatawarehouseSummaryConnection)
        Me.l.RepositoryItems.Add(Me.CmbDatawarehouseSummaryConnection)
        Me.EditItemDatawarehouseSummaryTable.Caption = "Edit Item Datawarehouse Summary Table"
        Me.EditItemDatawarehouseSummaryTable.Edit = Me.TxtDatawarehouseSummaryTable
        Me.l.Items.Add(Me.EditItemDatawarehouseSummaryTable)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.EditItemDatawarehouseSummaryTable)
        Me.l.RepositoryItems.Add(Me.TxtDatawarehouseSummaryTable)
        Me.ChkTrustServerCertificateScheduler.Name = "ChkTrustServerCertificateScheduler"
        Me.ChkTrustServerCertificateScheduler.Dock = DockStyle.Top
        Me.ChkTrustServerCertificateScheduler.Text = "Trust Server Certificate Scheduler"
        Me.GroupControl6.Controls.Add(Me.ChkTrustServerCertificateScheduler)
        Me.ChkSQLEncryptConnectionScheduler.Name = "ChkSQLEncryptConnectionScheduler"
        Me.ChkSQLEncryptConnectionScheduler.Dock = DockStyle.Top
        Me.ChkSQLEncryptConnectionScheduler.Text = "SQLEncrypt Connection Scheduler"
        Me.GroupControl6.Controls.Add(Me.ChkSQLEncryptConnectionScheduler)
        Me.XtraScrollableControl1.Name = "XtraScrollableControl1"
        Me.XtraScrollableControl1.Dock = DockStyle.Top
        Me.NavPageServiceSettings.Controls.Add(Me.XtraScrollableControl1)
        Me.XtraScrollableControl2.Name = "XtraScrollableControl2"
        Me.XtraScrollableControl2.Dock = DockStyle.Fill
        Me.NavPageEmail.Controls.Add(Me.XtraScrollableControl2)
        Me.PanelControl14.Name = "PanelControl14"
        Me.PanelControl14.Dock = DockStyle.Top
        Me.NavPageServiceSettings.Controls.Add(Me.PanelControl14)
        Me.lblEmailDesc.Name = "lblEmailDesc"
        Me.lblEmailDesc.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.lblEmailDesc)
        Me.btnSendTestEmail.Name = "btnSendTestEmail"
        Me.btnSendTestEmail.Text = "Send Test Email"
        Me.PanelControl14.Controls.Add(Me.btnSendTestEmail)
        Me.txtProfileMailServer.Name = "txtProfileMailServer"
        Me.txtProfileMailServer.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.txtProfileMailServer)
        Me.chkEmailProfileSSL.Name = "chkEmailProfileSSL"
        Me.chkEmailProfileSSL.Dock = DockStyle.Top
        Me.chkEmailProfileSSL.Text = "Email Profile SSL"
        Me.PanelControl14.Controls.Add(Me.chkEmailProfileSSL)
        Me.txtProfileMailServerPort.Name = "txtProfileMailServerPort"
        Me.txtProfileMailServerPort.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.txtProfileMailServerPort)
        Me.LabelControl66.Name = "LabelControl66"
        Me.LabelControl66.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl66)
        Me.txtProfileMailServerUserName.Name = "txtProfileMailServerUserName"
        Me.txtProfileMailServerUserName.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.txtProfileMailServerUserName)
        Me.txtProfileRecipient.Name = "txtProfileRecipient"
        Me.txtProfileRecipient.Dock = DockStyle.Fill
        Me.PanelControl14.Controls.Add(Me.txtProfileRecipient)
        Me.txtProfileMailServerPassword.Name = "txtProfileMailServerPassword"
        Me.txtProfileMailServerPassword.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.txtProfileMailServerPassword)
        Me.LabelControl65.Name = "LabelControl65"
        Me.LabelControl65.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl65)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.lblFrom)
        Me.LabelControl64.Name = "LabelControl64"
        Me.LabelControl64.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl64)
        Me.txtProfileFrom.Name = "txtProfileFrom"
        Me.txtProfileFrom.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.txtProfileFrom)
        Me.LabelControl59.Name = "LabelControl59"
        Me.LabelControl59.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl59)
        Me.lblRecipient.Name = "lblRecipient"
        Me.lblRecipient.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.lblRecipient)
        Me.LabelControl57.Name = "LabelControl57"
        Me.LabelControl57.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl57)
        Me.LabelControl60.Name = "LabelControl60"
        Me.LabelControl60.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl60)
        Me.LabelControl67.Name = "LabelControl67"
        Me.LabelControl67.Dock = DockStyle.Top
        Me.PanelControl14.Controls.Add(Me.LabelControl67)
        Me.RbnPageGroupMasterEmail.Name = "RbnPageGroupMasterEmail"
        Me.RbnPageGroupMasterEmail.Text = "Master Email"
        Me.RbnPageSchedulerTasks.Groups.Add(Me.RbnPageGroupMasterEmail)
        Me.BtnJobEmail.Caption = "Job Email"
        Me.l.Items.Add(Me.BtnJobEmail)
        Me.RbnPageGroupMasterEmail.ItemLinks.Add(Me.BtnJobEmail)
        Me.SplitContainerJobViewExecutionProperties.Name = "SplitContainerJobViewExecutionProperties"
        Me.SplitContainerJobViewExecutionProperties.Dock = DockStyle.Fill
        Me.SplitContainerJobViewExecutionProperties.Horizontal = False
        Me.PanelJob.Controls.Add(Me.SplitContainerJobViewExecutionProperties)
        Me.PropertyGridASJob.Name = "PropertyGridASJob"
        Me.PropertyGridASJob.Dock = DockStyle.Fill
        Me.SplitContainerJobViewExecutionProperties.Panel1.Controls.Add(Me.PropertyGridASJob)
        Me.NavBarGroupBridgit.Caption = "Nav Bar Bridgit"
        Me.NavBarControlMain.Groups.Add(Me.NavBarGroupBridgit)
        Me.BtnOpenBridgit.Caption = "Open Bridgit"
        Me.l.Items.Add(Me.BtnOpenBridgit)
        Me.RbnPageGroupMasterEmail.ItemLinks.Add(Me.BtnOpenBridgit)
        Me.NbiBridgitViewSettings.Caption = "Bridgit View Settings"
        Me.NavBarControlMain.Items.Add(Me.NbiBridgitViewSettings)
        Me.NavBarGroupBridgit.ItemLinks.Add(Me.NbiBridgitViewSettings)
        Me.NavPageBridgitDetails.Name = "NavPageBridgitDetails"
        Me.NavPageBridgitDetails.Caption = "Bridgit Details"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageBridgitDetails)
        Me.SplitContainerControlBridgitSettings.Name = "SplitContainerControlBridgitSettings"
        Me.SplitContainerControlBridgitSettings.Dock = DockStyle.Fill
        Me.NavPageBridgitDetails.Controls.Add(Me.SplitContainerControlBridgitSettings)
        Me.PropertyGridBridgit.Name = "PropertyGridBridgit"
        Me.PropertyGridBridgit.Dock = DockStyle.Fill
        Me.SplitContainerControlBridgitSettings.Panel1.Controls.Add(Me.PropertyGridBridgit)
        Me.PropertyDescriptionBridgit.Name = "PropertyDescriptionBridgit"
        Me.PropertyDescriptionBridgit.Dock = DockStyle.Top
        Me.SplitContainerControlBridgitSettings.Panel2.Controls.Add(Me.PropertyDescriptionBridgit)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit2)
        Me.l.RepositoryItems.Add(Me.RepositoryItemComboBox2)
        Me.l.RepositoryItems.Add(Me.RepositoryItemComboBox1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemHyperLinkEdit1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemHyperLinkEdit2)
        Me.rbnMapPage.Name = "rbnMapPage"
        Me.rbnMapPage.Text = "Map"
        Me.l.Pages.Add(Me.rbnMapPage)
        Me.RibbonPageGroup4.Name = "RibbonPageGroup4"
        Me.RibbonPageGroup4.Text = "4"
        Me.rbnMapPage.Groups.Add(Me.RibbonPageGroup4)
        Me.rbnMapSettings.Name = "rbnMapSettings"
        Me.rbnMapSettings.Text = "Map Settings"
        Me.rbnMapPage.Groups.Add(Me.rbnMapSettings)
        Me.rbnReleaseNotes.Name = "rbnReleaseNotes"
        Me.rbnReleaseNotes.Text = "Release Notes"
        Me.UpdateCategory.Pages.Add(Me.rbnReleaseNotes)
        Me.RibbonGaugeOptions.Name = "RibbonGaugeOptions"
        Me.RibbonGaugeOptions.Text = "Gauge Options"
        Me.categoryCharting.Pages.Add(Me.RibbonGaugeOptions)
        Me.ribbonPageCharting.Name = "ribbonPageCharting"
        Me.ribbonPageCharting.Text = "Charting"
        Me.categoryCharting.Pages.Add(Me.ribbonPageCharting)
        Me.rbnPageGroupTooltip.Name = "rbnPageGroupTooltip"
        Me.rbnPageGroupTooltip.Text = "Tooltip"
        Me.ribbonPageCharting.Groups.Add(Me.rbnPageGroupTooltip)
        Me.ribbonGaugeType.Name = "ribbonGaugeType"
        Me.ribbonGaugeType.Text = "Gauge Type"
        Me.RibbonGaugeOptions.Groups.Add(Me.ribbonGaugeType)
        Me.rbnPageChartingOptions.Name = "rbnPageChartingOptions"
        Me.rbnPageChartingOptions.Text = "Charting Options"
        Me.categoryCharting.Pages.Add(Me.rbnPageChartingOptions)
        Me.RbnGroupChartingOptions.Name = "RbnGroupChartingOptions"
        Me.RbnGroupChartingOptions.Text = "Charting Options"
        Me.rbnPageChartingOptions.Groups.Add(Me.RbnGroupChartingOptions)
        Me.rbnPageDetails.Name = "rbnPageDetails"
        Me.rbnPageDetails.Text = "Details"
        Me.l.Pages.Add(Me.rbnPageDetails)
        Me.rbnGroupDetails.Name = "rbnGroupDetails"
        Me.rbnGroupDetails.Text = "Details"
        Me.rbnPageDetails.Groups.Add(Me.rbnGroupDetails)
        Me.btnSearch.Caption = "Search"
        Me.l.Items.Add(Me.btnSearch)
        Me.rbnGroupDetails.ItemLinks.Add(Me.btnSearch)
        Me.NavBarItemDashBoards.Text = "Dash Boards"
        Me.NavBarMain.Items.Add(Me.NavBarItemDashBoards)
        Me.btnRemoveMasterJob.Caption = "Remove Master Job"
        Me.l.Items.Add(Me.btnRemoveMasterJob)
        Me.rbnGroupDetails.ItemLinks.Add(Me.btnRemoveMasterJob)
        Me.ContextMenuStripMasterJob.Ribbon = Me.l
        Me.btnFinishedReporting.Caption = "Finished Reporting"
        Me.l.Items.Add(Me.btnFinishedReporting)
        Me.rbnGroupDetails.ItemLinks.Add(Me.btnFinishedReporting)
        Me.btnMasterJob.Caption = "Master Job"
        Me.l.Items.Add(Me.btnMasterJob)
        Me.rbnGroupDetails.ItemLinks.Add(Me.btnMasterJob)
        Me.btnAutoScheduler.Caption = "Auto Scheduler"
        Me.l.Items.Add(Me.btnAutoScheduler)
        Me.rbnGroupDetails.ItemLinks.Add(Me.btnAutoScheduler)
        Me.NavBarItemVDMOptions.Text = "VDMOptions"
        Me.NavBarMain.Items.Add(Me.NavBarItemVDMOptions)
        Me.rbnPageGroupRemoveFRandVis.Name = "rbnPageGroupRemoveFRandVis"
        Me.rbnPageGroupRemoveFRandVis.Text = "Remove FRand Vis"
        Me.rbnPageDetails.Groups.Add(Me.rbnPageGroupRemoveFRandVis)
        Me.btnAddReservedWord.Caption = "Add Reserved Word"
        Me.l.Items.Add(Me.btnAddReservedWord)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAddReservedWord)
        Me.ContextMenuStripReservedWords.Ribbon = Me.l
        Me.btnAddReservedWordBody.Caption = "Add Reserved Word Body"
        Me.l.Items.Add(Me.btnAddReservedWordBody)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAddReservedWordBody)
        Me.ContextMenuStripAddReservedWordBody.Ribbon = Me.l
        Me.SubMenuReservedWords.Caption = "Sub Menu Reserved Words"
        Me.l.Items.Add(Me.SubMenuReservedWords)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.SubMenuReservedWords)
        Me.btnAtDate.Caption = "At Date"
        Me.l.Items.Add(Me.btnAtDate)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtDate)
        Me.btnAtXDaysAgo.Caption = "At XDays Ago"
        Me.l.Items.Add(Me.btnAtXDaysAgo)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXDaysAgo)
        Me.btnAtXDaysOut.Caption = "At XDays Out"
        Me.l.Items.Add(Me.btnAtXDaysOut)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXDaysOut)
        Me.btnAtWeeksAgo.Caption = "At Weeks Ago"
        Me.l.Items.Add(Me.btnAtWeeksAgo)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtWeeksAgo)
        Me.btnAtWeeksOut.Caption = "At Weeks Out"
        Me.l.Items.Add(Me.btnAtWeeksOut)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtWeeksOut)
        Me.btnAtThisMonth.Caption = "At This Month"
        Me.l.Items.Add(Me.btnAtThisMonth)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtThisMonth)
        Me.btnAtLastMonth.Caption = "At Last Month"
        Me.l.Items.Add(Me.btnAtLastMonth)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtLastMonth)
        Me.btnAtXMonthsAgo.Caption = "At XMonths Ago"
        Me.l.Items.Add(Me.btnAtXMonthsAgo)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXMonthsAgo)
        Me.btnAtXMonthsOut.Caption = "At XMonths Out"
        Me.l.Items.Add(Me.btnAtXMonthsOut)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXMonthsOut)
        Me.btnAtXYearsAgo.Caption = "At XYears Ago"
        Me.l.Items.Add(Me.btnAtXYearsAgo)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXYearsAgo)
        Me.btnAtXYearsOut.Caption = "At XYears Out"
        Me.l.Items.Add(Me.btnAtXYearsOut)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXYearsOut)
        Me.btnAtXDayYMonthsAgo.Caption = "At XDay YMonths Ago"
        Me.l.Items.Add(Me.btnAtXDayYMonthsAgo)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXDayYMonthsAgo)
        Me.btnAtXDayYMonthsOut.Caption = "At XDay YMonths Out"
        Me.l.Items.Add(Me.btnAtXDayYMonthsOut)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtXDayYMonthsOut)
        Me.btnAtLastDayofLastMonth.Caption = "At Last Dayof Last Month"
        Me.l.Items.Add(Me.btnAtLastDayofLastMonth)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.btnAtLastDayofLastMonth)
        Me.btnResetTables.Name = "btnResetTables"
        Me.btnResetTables.Dock = DockStyle.Top
        Me.btnResetTables.Text = "Reset Tables"
        Me.PanelControl7.Controls.Add(Me.btnResetTables)
        Me.NavPageDetails.Name = "NavPageDetails"
        Me.NavPageDetails.Caption = "Details"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageDetails)
        Me.NavPageSummary.Name = "NavPageSummary"
        Me.NavPageSummary.Caption = "Summary"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageSummary)
        Me.dvgSummary.Name = "dvgSummary"
        Me.dvgSummary.Dock = DockStyle.Fill
        Me.NavPageSummary.Controls.Add(Me.dvgSummary)
        Me.GridView2.Name = "GridView2"
        Me.dvgSummary.MainView = Me.GridView2
        Me.dvgSummary.ViewCollection.Add(Me.GridView2)
        Me.NavPagePivot.Name = "NavPagePivot"
        Me.NavPagePivot.Caption = "Pivot"
        Me.NavigationFrameMain.Pages.Add(Me.NavPagePivot)
        Me.pvtDetails.Name = "pvtDetails"
        Me.pvtDetails.Dock = DockStyle.Fill
        Me.NavPagePivot.Controls.Add(Me.pvtDetails)
        Me.NavPageAdvChart.Name = "NavPageAdvChart"
        Me.NavPageAdvChart.Caption = "Adv Chart"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageAdvChart)
        Me.ChartControl1.Name = "ChartControl1"
        Me.ChartControl1.Dock = DockStyle.Fill
        Me.NavPageAdvChart.Controls.Add(Me.ChartControl1)
        Me.NavPageNotes.Name = "NavPageNotes"
        Me.NavPageNotes.Caption = "Notes"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageNotes)
        Me.NavPageTotals.Name = "NavPageTotals"
        Me.NavPageTotals.Caption = "Totals"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageTotals)
        Me.dvgSumDetail.Name = "dvgSumDetail"
        Me.dvgSumDetail.Dock = DockStyle.Fill
        Me.NavPageTotals.Controls.Add(Me.dvgSumDetail)
        Me.dvgSumDetail.MainView = Me.GridView3
        Me.dvgSumDetail.ViewCollection.Add(Me.GridView3)
        Me.NavPageAdvQuery.Name = "NavPageAdvQuery"
        Me.NavPageAdvQuery.Caption = "Adv Query"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageAdvQuery)
        Me.NavPageViewParameters.Name = "NavPageViewParameters"
        Me.NavPageViewParameters.Caption = "View Parameters"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageViewParameters)
        Me.SplitContainterParameters.Name = "SplitContainterParameters"
        Me.SplitContainterParameters.Dock = DockStyle.Fill
        Me.NavPageViewParameters.Controls.Add(Me.SplitContainterParameters)
        Me.ViewParameterExampleGroup.Name = "ViewParameterExampleGroup"
        Me.ViewParameterExampleGroup.Dock = DockStyle.Fill
        Me.ViewParameterExampleGroup.Text = "View Parameter Example Group"
        Me.SplitContainterParameters.Panel2.Controls.Add(Me.ViewParameterExampleGroup)
        Me.GroupControl5.Name = "GroupControl5"
        Me.GroupControl5.Dock = DockStyle.Top
        Me.GroupControl5.Text = "Group Control5"
        Me.NavPageViewParameters.Controls.Add(Me.GroupControl5)
        Me.splitContainerParameters.Name = "splitContainerParameters"
        Me.splitContainerParameters.Dock = DockStyle.Fill
        Me.TabPageParameters.Controls.Add(Me.splitContainerParameters)
        Me.ViewParameterListbox.Name = "ViewParameterListbox"
        Me.ViewParameterListbox.Dock = DockStyle.Fill
        Me.splitContainerParameters.Panel1.Controls.Add(Me.ViewParameterListbox)
        Me.ParameterDescription.Name = "ParameterDescription"
        Me.ParameterDescription.Dock = DockStyle.Top
        Me.splitContainerParameters.Panel2.Controls.Add(Me.ParameterDescription)
        Me.ParameterGrid.Name = "ParameterGrid"
        Me.ParameterGrid.Dock = DockStyle.Fill
        Me.splitContainerParameters.Panel2.Controls.Add(Me.ParameterGrid)
        Me.grpVDMVariableFilters.Name = "grpVDMVariableFilters"
        Me.grpVDMVariableFilters.Dock = DockStyle.Fill
        Me.grpVDMVariableFilters.Text = "VDMVariable Filters"
        Me.TabPageVariableFilters.Controls.Add(Me.grpVDMVariableFilters)
        Me.NavPageStandardChart.Name = "NavPageStandardChart"
        Me.NavPageStandardChart.Caption = "Standard Chart"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageStandardChart)
        Me.StandardChartSplit.Name = "StandardChartSplit"
        Me.StandardChartSplit.Dock = DockStyle.Fill
        Me.NavPageStandardChart.Controls.Add(Me.StandardChartSplit)
        Me.tcCharting.Name = "tcCharting"
        Me.tcCharting.Dock = DockStyle.Fill
        Me.NavPageStandardChart.Controls.Add(Me.tcCharting)
        Me.tabChart1.Name = "tabChart1"
        Me.tabChart1.Text = "Chart1"
        Me.tcCharting.TabPages.Add(Me.tabChart1)
        Me.PanelControl6.Name = "PanelControl6"
        Me.PanelControl6.Dock = DockStyle.Top
        Me.NavPageStandardChart.Controls.Add(Me.PanelControl6)
        Me.grpChart1MarkerLines.Name = "grpChart1MarkerLines"
        Me.grpChart1MarkerLines.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Text = "Chart1 Marker Lines"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart1MarkerLines)
        Me.LabelControl15.Name = "LabelControl15"
        Me.LabelControl15.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl15)
        Me.LabelControl14.Name = "LabelControl14"
        Me.LabelControl14.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl14)
        Me.LabelControl13.Name = "LabelControl13"
        Me.LabelControl13.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl13)
        Me.LabelControl12.Name = "LabelControl12"
        Me.LabelControl12.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl12)
        Me.LabelControl11.Name = "LabelControl11"
        Me.LabelControl11.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl11)
        Me.LabelControl10.Name = "LabelControl10"
        Me.LabelControl10.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl10)
        Me.LabelControl9.Name = "LabelControl9"
        Me.LabelControl9.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl9)
        Me.LabelControl8.Name = "LabelControl8"
        Me.LabelControl8.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl8)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl7)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.LabelControl6)
        Me.txtChart1ML5.Name = "txtChart1ML5"
        Me.txtChart1ML5.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.txtChart1ML5)
        Me.txtChart1ML4.Name = "txtChart1ML4"
        Me.txtChart1ML4.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.txtChart1ML4)
        Me.txtChart1ML3.Name = "txtChart1ML3"
        Me.txtChart1ML3.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.txtChart1ML3)
        Me.txtChart1ML2.Name = "txtChart1ML2"
        Me.txtChart1ML2.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.txtChart1ML2)
        Me.txtChart1ML1.Name = "txtChart1ML1"
        Me.txtChart1ML1.Dock = DockStyle.Top
        Me.grpChart1MarkerLines.Controls.Add(Me.txtChart1ML1)
        Me.grpChart1Options.Name = "grpChart1Options"
        Me.grpChart1Options.Dock = DockStyle.Top
        Me.grpChart1Options.Text = "Chart1 Options"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart1Options)
        Me.chkShowTrend.Name = "chkShowTrend"
        Me.chkShowTrend.Dock = DockStyle.Top
        Me.chkShowTrend.Text = "Show Trend"
        Me.grpChart1Options.Controls.Add(Me.chkShowTrend)
        Me.chkChart1ShowLegend.Name = "chkChart1ShowLegend"
        Me.chkChart1ShowLegend.Dock = DockStyle.Top
        Me.chkChart1ShowLegend.Text = "Chart1 Show Legend"
        Me.grpChart1Options.Controls.Add(Me.chkChart1ShowLegend)
        Me.chkChart1DateTime.Name = "chkChart1DateTime"
        Me.chkChart1DateTime.Dock = DockStyle.Top
        Me.chkChart1DateTime.Text = "Chart1 Date Time"
        Me.grpChart1Options.Controls.Add(Me.chkChart1DateTime)
        Me.chkShowAvg.Name = "chkShowAvg"
        Me.chkShowAvg.Dock = DockStyle.Top
        Me.chkShowAvg.Text = "Show Avg"
        Me.grpChart1Options.Controls.Add(Me.chkShowAvg)
        Me.chk3D.Name = "chk3D"
        Me.chk3D.Dock = DockStyle.Top
        Me.chk3D.Text = "3 D"
        Me.grpChart1Options.Controls.Add(Me.chk3D)
        Me.chkSmartLabels.Name = "chkSmartLabels"
        Me.chkSmartLabels.Dock = DockStyle.Top
        Me.chkSmartLabels.Text = "Smart Labels"
        Me.grpChart1Options.Controls.Add(Me.chkSmartLabels)
        Me.chkChart1BollingerBands.Name = "chkChart1BollingerBands"
        Me.chkChart1BollingerBands.Dock = DockStyle.Top
        Me.chkChart1BollingerBands.Text = "Chart1 Bollinger Bands"
        Me.grpChart1Options.Controls.Add(Me.chkChart1BollingerBands)
        Me.chkAnimate.Name = "chkAnimate"
        Me.chkAnimate.Dock = DockStyle.Top
        Me.chkAnimate.Text = "Animate"
        Me.grpChart1Options.Controls.Add(Me.chkAnimate)
        Me.chkSortByY.Name = "chkSortByY"
        Me.chkSortByY.Dock = DockStyle.Top
        Me.chkSortByY.Text = "Sort By Y"
        Me.grpChart1Options.Controls.Add(Me.chkSortByY)
        Me.grpChart1Main.Name = "grpChart1Main"
        Me.grpChart1Main.Dock = DockStyle.Top
        Me.grpChart1Main.Text = "Chart1 Main"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart1Main)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.LabelControl5)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.LabelControl4)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.LabelControl3)
        Me.Label1.Name = "Label1"
        Me.Label1.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.Label1)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.LabelControl1)
        Me.btnRefreshChart1.Name = "btnRefreshChart1"
        Me.btnRefreshChart1.Dock = DockStyle.Top
        Me.btnRefreshChart1.Text = "Refresh Chart1"
        Me.grpChart1Main.Controls.Add(Me.btnRefreshChart1)
        Me.cmbChartOption2.Name = "cmbChartOption2"
        Me.cmbChartOption2.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.cmbChartOption2)
        Me.cmbChartOption1.Name = "cmbChartOption1"
        Me.cmbChartOption1.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.cmbChartOption1)
        Me.cmbGraphValueType.Name = "cmbGraphValueType"
        Me.cmbGraphValueType.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.cmbGraphValueType)
        Me.cmbChartType.Name = "cmbChartType"
        Me.cmbChartType.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.cmbChartType)
        Me.txtChartTitle.Name = "txtChartTitle"
        Me.txtChartTitle.Dock = DockStyle.Top
        Me.grpChart1Main.Controls.Add(Me.txtChartTitle)
        Me.tabChart2.Name = "tabChart2"
        Me.tabChart2.Text = "Chart2"
        Me.tcCharting.TabPages.Add(Me.tabChart2)
        Me.PanelControl8.Name = "PanelControl8"
        Me.PanelControl8.Dock = DockStyle.Top
        Me.NavPageStandardChart.Controls.Add(Me.PanelControl8)
        Me.grpChart2MarkerLines.Name = "grpChart2MarkerLines"
        Me.grpChart2MarkerLines.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Text = "Chart2 Marker Lines"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart2MarkerLines)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl18)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl19)
        Me.LabelControl20.Name = "LabelControl20"
        Me.LabelControl20.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl20)
        Me.LabelControl21.Name = "LabelControl21"
        Me.LabelControl21.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl21)
        Me.LabelControl22.Name = "LabelControl22"
        Me.LabelControl22.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl22)
        Me.LabelControl23.Name = "LabelControl23"
        Me.LabelControl23.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl23)
        Me.LabelControl24.Name = "LabelControl24"
        Me.LabelControl24.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl24)
        Me.LabelControl25.Name = "LabelControl25"
        Me.LabelControl25.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl25)
        Me.LabelControl26.Name = "LabelControl26"
        Me.LabelControl26.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl26)
        Me.LabelControl27.Name = "LabelControl27"
        Me.LabelControl27.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.LabelControl27)
        Me.txtChart2ML5.Name = "txtChart2ML5"
        Me.txtChart2ML5.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.txtChart2ML5)
        Me.txtChart2ML4.Name = "txtChart2ML4"
        Me.txtChart2ML4.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.txtChart2ML4)
        Me.txtChart2ML3.Name = "txtChart2ML3"
        Me.txtChart2ML3.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.txtChart2ML3)
        Me.txtChart2ML2.Name = "txtChart2ML2"
        Me.txtChart2ML2.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.txtChart2ML2)
        Me.txtChart2ML1.Name = "txtChart2ML1"
        Me.txtChart2ML1.Dock = DockStyle.Top
        Me.grpChart2MarkerLines.Controls.Add(Me.txtChart2ML1)
        Me.grpChart2Options.Name = "grpChart2Options"
        Me.grpChart2Options.Dock = DockStyle.Top
        Me.grpChart2Options.Text = "Chart2 Options"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart2Options)
        Me.chkShowTrend2.Name = "chkShowTrend2"
        Me.chkShowTrend2.Dock = DockStyle.Top
        Me.chkShowTrend2.Text = "Show Trend2"
        Me.grpChart2Options.Controls.Add(Me.chkShowTrend2)
        Me.chkChart2ShowLegend.Name = "chkChart2ShowLegend"
        Me.chkChart2ShowLegend.Dock = DockStyle.Top
        Me.chkChart2ShowLegend.Text = "Chart2 Show Legend"
        Me.grpChart2Options.Controls.Add(Me.chkChart2ShowLegend)
        Me.chkChart2DateTime.Name = "chkChart2DateTime"
        Me.chkChart2DateTime.Dock = DockStyle.Top
        Me.chkChart2DateTime.Text = "Chart2 Date Time"
        Me.grpChart2Options.Controls.Add(Me.chkChart2DateTime)
        Me.chkShowAvg2.Name = "chkShowAvg2"
        Me.chkShowAvg2.Dock = DockStyle.Top
        Me.chkShowAvg2.Text = "Show Avg2"
        Me.grpChart2Options.Controls.Add(Me.chkShowAvg2)
        Me.chk3D2.Name = "chk3D2"
        Me.chk3D2.Dock = DockStyle.Top
        Me.chk3D2.Text = "3 D2"
        Me.grpChart2Options.Controls.Add(Me.chk3D2)
        Me.chkSmartLabels2.Name = "chkSmartLabels2"
        Me.chkSmartLabels2.Dock = DockStyle.Top
        Me.chkSmartLabels2.Text = "Smart Labels2"
        Me.grpChart2Options.Controls.Add(Me.chkSmartLabels2)
        Me.chkChart2BollingerBands.Name = "chkChart2BollingerBands"
        Me.chkChart2BollingerBands.Dock = DockStyle.Top
        Me.chkChart2BollingerBands.Text = "Chart2 Bollinger Bands"
        Me.grpChart2Options.Controls.Add(Me.chkChart2BollingerBands)
        Me.chkAnimate2.Name = "chkAnimate2"
        Me.chkAnimate2.Dock = DockStyle.Top
        Me.chkAnimate2.Text = "Animate2"
        Me.grpChart2Options.Controls.Add(Me.chkAnimate2)
        Me.chkSortByY2.Name = "chkSortByY2"
        Me.chkSortByY2.Dock = DockStyle.Top
        Me.chkSortByY2.Text = "Sort By Y2"
        Me.grpChart2Options.Controls.Add(Me.chkSortByY2)
        Me.grpChart2Main.Name = "grpChart2Main"
        Me.grpChart2Main.Dock = DockStyle.Top
        Me.grpChart2Main.Text = "Chart2 Main"
        Me.NavPageStandardChart.Controls.Add(Me.grpChart2Main)
        Me.LabelControl28.Name = "LabelControl28"
        Me.LabelControl28.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.LabelControl28)
        Me.LabelControl29.Name = "LabelControl29"
        Me.LabelControl29.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.LabelControl29)
        Me.LabelControl30.Name = "LabelControl30"
        Me.LabelControl30.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.LabelControl30)
        Me.LabelControl31.Name = "LabelControl31"
        Me.LabelControl31.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.LabelControl31)
        Me.LabelControl32.Name = "LabelControl32"
        Me.LabelControl32.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.LabelControl32)
        Me.btnRefreshChart2.Name = "btnRefreshChart2"
        Me.btnRefreshChart2.Dock = DockStyle.Top
        Me.btnRefreshChart2.Text = "Refresh Chart2"
        Me.grpChart2Main.Controls.Add(Me.btnRefreshChart2)
        Me.cmbChartOption2_2.Name = "cmbChartOption2_2"
        Me.cmbChartOption2_2.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.cmbChartOption2_2)
        Me.cmbChartOption1_2.Name = "cmbChartOption1_2"
        Me.cmbChartOption1_2.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.cmbChartOption1_2)
        Me.cmbGraphValueType2.Name = "cmbGraphValueType2"
        Me.cmbGraphValueType2.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.cmbGraphValueType2)
        Me.cmbChartType2.Name = "cmbChartType2"
        Me.cmbChartType2.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.cmbChartType2)
        Me.txtChartTitle2.Name = "txtChartTitle2"
        Me.txtChartTitle2.Dock = DockStyle.Top
        Me.grpChart2Main.Controls.Add(Me.txtChartTitle2)
        Me.NavPageAddOns.Name = "NavPageAddOns"
        Me.NavPageAddOns.Caption = "Add Ons"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageAddOns)
        Me.grpExportOptions.Name = "grpExportOptions"
        Me.grpExportOptions.Dock = DockStyle.Top
        Me.grpExportOptions.Text = "Export Options"
        Me.NavPageAddOns.Controls.Add(Me.grpExportOptions)
        Me.txtExportImage.Name = "txtExportImage"
        Me.txtExportImage.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportImage)
        Me.chkAlternateRowColor.Name = "chkAlternateRowColor"
        Me.chkAlternateRowColor.Dock = DockStyle.Top
        Me.chkAlternateRowColor.Text = "Alternate Row Color"
        Me.grpExportOptions.Controls.Add(Me.chkAlternateRowColor)
        Me.txtExportTitle.Name = "txtExportTitle"
        Me.txtExportTitle.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportTitle)
        Me.btnImageLookup.Name = "btnImageLookup"
        Me.btnImageLookup.Dock = DockStyle.Top
        Me.btnImageLookup.Text = "Image Lookup"
        Me.grpExportOptions.Controls.Add(Me.btnImageLookup)
        Me.txtExportSubTitle1.Name = "txtExportSubTitle1"
        Me.txtExportSubTitle1.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportSubTitle1)
        Me.LabelControl46.Name = "LabelControl46"
        Me.LabelControl46.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl46)
        Me.txtExportSubTitle2.Name = "txtExportSubTitle2"
        Me.txtExportSubTitle2.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportSubTitle2)
        Me.LabelControl45.Name = "LabelControl45"
        Me.LabelControl45.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl45)
        Me.txtExportTitleLocation.Name = "txtExportTitleLocation"
        Me.txtExportTitleLocation.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportTitleLocation)
        Me.LabelControl44.Name = "LabelControl44"
        Me.LabelControl44.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl44)
        Me.txtExportFirstRow.Name = "txtExportFirstRow"
        Me.txtExportFirstRow.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportFirstRow)
        Me.LabelControl43.Name = "LabelControl43"
        Me.LabelControl43.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl43)
        Me.txtExportImageXAxis.Name = "txtExportImageXAxis"
        Me.txtExportImageXAxis.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportImageXAxis)
        Me.LabelControl42.Name = "LabelControl42"
        Me.LabelControl42.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl42)
        Me.txtExportImageYAxis.Name = "txtExportImageYAxis"
        Me.txtExportImageYAxis.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportImageYAxis)
        Me.LabelControl41.Name = "LabelControl41"
        Me.LabelControl41.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl41)
        Me.txtExportImageHeight.Name = "txtExportImageHeight"
        Me.txtExportImageHeight.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportImageHeight)
        Me.LabelControl40.Name = "LabelControl40"
        Me.LabelControl40.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl40)
        Me.txtExportImageWidth.Name = "txtExportImageWidth"
        Me.txtExportImageWidth.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.txtExportImageWidth)
        Me.LabelControl39.Name = "LabelControl39"
        Me.LabelControl39.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl39)
        Me.LabelControl33.Name = "LabelControl33"
        Me.LabelControl33.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl33)
        Me.LabelControl38.Name = "LabelControl38"
        Me.LabelControl38.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl38)
        Me.LabelControl34.Name = "LabelControl34"
        Me.LabelControl34.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl34)
        Me.LabelControl37.Name = "LabelControl37"
        Me.LabelControl37.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl37)
        Me.LabelControl35.Name = "LabelControl35"
        Me.LabelControl35.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl35)
        Me.LabelControl36.Name = "LabelControl36"
        Me.LabelControl36.Dock = DockStyle.Top
        Me.grpExportOptions.Controls.Add(Me.LabelControl36)
        Me.NavPageFormulas.Name = "NavPageFormulas"
        Me.NavPageFormulas.Caption = "Formulas"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageFormulas)
        Me.SplitContainerControl6.Name = "SplitContainerControl6"
        Me.SplitContainerControl6.Dock = DockStyle.Fill
        Me.NavPageFormulas.Controls.Add(Me.SplitContainerControl6)
        Me.SplitContainerControl7.Name = "SplitContainerControl7"
        Me.SplitContainerControl7.Dock = DockStyle.Fill
        Me.NavPageFormulas.Controls.Add(Me.SplitContainerControl7)
        Me.chkSummaryFormula.Name = "chkSummaryFormula"
        Me.chkSummaryFormula.Dock = DockStyle.Top
        Me.chkSummaryFormula.Text = "Summary Formula"
        Me.SplitContainerControl7.Panel1.Controls.Add(Me.chkSummaryFormula)
        Me.LabelControl50.Name = "LabelControl50"
        Me.LabelControl50.Dock = DockStyle.Top
        Me.SplitContainerControl7.Panel2.Controls.Add(Me.LabelControl50)
        Me.chkDetailFormula.Name = "chkDetailFormula"
        Me.chkDetailFormula.Dock = DockStyle.Top
        Me.chkDetailFormula.Text = "Detail Formula"
        Me.SplitContainerControl7.Panel2.Controls.Add(Me.chkDetailFormula)
        Me.cmbFormulaFunction.Name = "cmbFormulaFunction"
        Me.cmbFormulaFunction.Dock = DockStyle.Top
        Me.SplitContainerControl7.Panel2.Controls.Add(Me.cmbFormulaFunction)
        Me.LabelControl51.Name = "LabelControl51"
        Me.LabelControl51.Dock = DockStyle.Top
        Me.SplitContainerControl7.Panel2.Controls.Add(Me.LabelControl51)
        Me.txtFormulaName.Name = "txtFormulaName"
        Me.txtFormulaName.Dock = DockStyle.Top
        Me.SplitContainerControl7.Panel2.Controls.Add(Me.txtFormulaName)
        Me.GroupControl2.Name = "GroupControl2"
        Me.GroupControl2.Dock = DockStyle.Top
        Me.GroupControl2.Text = "Group Control2"
        Me.NavPageFormulas.Controls.Add(Me.GroupControl2)
        Me.lblExample.Name = "lblExample"
        Me.lblExample.Dock = DockStyle.Top
        Me.GroupControl2.Controls.Add(Me.lblExample)
        Me.LabelControl52.Name = "LabelControl52"
        Me.LabelControl52.Dock = DockStyle.Top
        Me.GroupControl2.Controls.Add(Me.LabelControl52)
        Me.txtFormula.Name = "txtFormula"
        Me.txtFormula.Dock = DockStyle.Fill
        Me.GroupControl2.Controls.Add(Me.txtFormula)
        Me.cmbDataType.Name = "cmbDataType"
        Me.cmbDataType.Dock = DockStyle.Top
        Me.GroupControl2.Controls.Add(Me.cmbDataType)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Dock = DockStyle.Top
        Me.GroupControl1.Text = "Group Control1"
        Me.NavPageFormulas.Controls.Add(Me.GroupControl1)
        Me.tvFormulas.Name = "tvFormulas"
        Me.tvFormulas.Dock = DockStyle.Fill
        Me.GroupControl1.Controls.Add(Me.tvFormulas)
        Me.NavPageAutoScheduler.Name = "NavPageAutoScheduler"
        Me.NavPageAutoScheduler.Caption = "Auto Scheduler"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageAutoScheduler)
        Me.NavFrameAS.Name = "NavFrameAS"
        Me.NavFrameAS.Dock = DockStyle.Fill
        Me.NavPageAutoScheduler.Controls.Add(Me.NavFrameAS)
        Me.NavPaneASSetup.Name = "NavPaneASSetup"
        Me.NavPaneASSetup.Caption = "ASSetup"
        Me.NavFrameAS.Pages.Add(Me.NavPaneASSetup)
        Me.NavPaneParameters.Name = "NavPaneParameters"
        Me.NavPaneParameters.Caption = "Parameters"
        Me.NavFrameAS.Pages.Add(Me.NavPaneParameters)
        Me.NavPageMasterJob.Name = "NavPageMasterJob"
        Me.NavPageMasterJob.Caption = "Master Job"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageMasterJob)
        Me.grpJobListing.Name = "grpJobListing"
        Me.grpJobListing.Dock = DockStyle.Top
        Me.grpJobListing.Text = "Job Listing"
        Me.NavPageMasterJob.Controls.Add(Me.grpJobListing)
        Me.lstJobNames.Name = "lstJobNames"
        Me.lstJobNames.Dock = DockStyle.Fill
        Me.grpJobListing.Controls.Add(Me.lstJobNames)
        Me.NavPageSettings.Name = "NavPageSettings"
        Me.NavPageSettings.Caption = "Settings"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageSettings)
        Me.NavPageProfiles.Name = "NavPageProfiles"
        Me.NavPageProfiles.Caption = "Profiles"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageProfiles)
        Me.NavBarProfiles.Name = "NavBarProfiles"
        Me.NavBarProfiles.Dock = DockStyle.Bottom
        Me.NavPageProfiles.Controls.Add(Me.NavBarProfiles)
        Me.NavFrameProfiles.Name = "NavFrameProfiles"
        Me.NavFrameProfiles.Dock = DockStyle.Fill
        Me.NavPageProfiles.Controls.Add(Me.NavFrameProfiles)
        Me.NavPageEmail.Name = "NavPageEmail"
        Me.NavPageEmail.Caption = "Email"
        Me.NavFrameProfiles.Pages.Add(Me.NavPageEmail)
        Me.nbiGroupAutomation.Caption = "Automation"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupAutomation)
        Me.nbiAutoScheduler.Caption = "Auto Scheduler"
        Me.NavBarControlMain.Items.Add(Me.nbiAutoScheduler)
        Me.nbiGroupAutomation.ItemLinks.Add(Me.nbiAutoScheduler)
        Me.nbiMasterJob.Caption = "Master Job"
        Me.NavBarControlMain.Items.Add(Me.nbiMasterJob)
        Me.nbiGroupAutomation.ItemLinks.Add(Me.nbiMasterJob)
        Me.nbiGroupSettings.Caption = "Settings"
        Me.NavBarControlMain.Groups.Add(Me.nbiGroupSettings)
        Me.nbiOptions.Caption = "Options"
        Me.NavBarControlMain.Items.Add(Me.nbiOptions)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiOptions)
        Me.nbiGroupSettings.ItemLinks.Add(Me.NbiGlobalOptions)
        Me.nbiGroupSettings.ItemLinks.Add(Me.NbiServiceOptions)
        Me.nbiProfiles.Caption = "Profiles"
        Me.NavBarControlMain.Items.Add(Me.nbiProfiles)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiProfiles)
        Me.NavBarItemEmail.Text = "Email"
        Me.NavBarProfiles.Items.Add(Me.NavBarItemEmail)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Dock = DockStyle.Top
        Me.NavPageEmail.Controls.Add(Me.PanelControl1)
        Me.PanelControl2.Name = "PanelControl2"
        Me.PanelControl2.Dock = DockStyle.Fill
        Me.PanelControl7.Name = "PanelControl7"
        Me.PanelControl7.Dock = DockStyle.Top
        Me.PanelControl9.Name = "PanelControl9"
        Me.PanelControl9.Dock = DockStyle.Fill
        Me.PanelControl2.Controls.Add(Me.PanelControl9)
        Me.PanelControl2.Controls.Add(Me.PanelControl7)
        Me.lblSelectedPage.Name = "lblSelectedPage"
        Me.lblSelectedPage.Dock = DockStyle.Top
        Me.PanelControl9.Controls.Add(Me.lblSelectedPage)
        Me.btnRefreshMap.Name = "btnRefreshMap"
        Me.btnRefreshMap.Dock = DockStyle.Top
        Me.btnRefreshMap.Text = "Refresh Map"
        Me.PanelControl9.Controls.Add(Me.btnRefreshMap)
        Me.btnRefreshGauge.Name = "btnRefreshGauge"
        Me.btnRefreshGauge.Dock = DockStyle.Top
        Me.btnRefreshGauge.Text = "Refresh Gauge"
        Me.PanelControl9.Controls.Add(Me.btnRefreshGauge)
        Me.btnResetChart.Name = "btnResetChart"
        Me.btnResetChart.Dock = DockStyle.Top
        Me.btnResetChart.Text = "Reset Chart"
        Me.PanelControl9.Controls.Add(Me.btnResetChart)
        Me.btnChartDesigner.Name = "btnChartDesigner"
        Me.btnChartDesigner.Dock = DockStyle.Top
        Me.btnChartDesigner.Text = "Chart Designer"
        Me.PanelControl9.Controls.Add(Me.btnChartDesigner)
        Me.chkAdvFiltering.Name = "chkAdvFiltering"
        Me.chkAdvFiltering.Dock = DockStyle.Top
        Me.chkAdvFiltering.Text = "Adv Filtering"
        Me.PanelControl9.Controls.Add(Me.chkAdvFiltering)
        Me.chkUseAdvancedQuery.Name = "chkUseAdvancedQuery"
        Me.chkUseAdvancedQuery.Dock = DockStyle.Top
        Me.chkUseAdvancedQuery.Text = "Use Advanced Query"
        Me.PanelControl9.Controls.Add(Me.chkUseAdvancedQuery)
        Me.nbiVisualizeViewer.Caption = "Visualize Viewer"
        Me.NavBarControlMain.Items.Add(Me.nbiVisualizeViewer)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiVisualizeViewer)
        Me.nbiVisualizeDesigner.Caption = "Visualize Designer"
        Me.NavBarControlMain.Items.Add(Me.nbiVisualizeDesigner)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiVisualizeDesigner)
        Me.btnCheckEmailConfig.Name = "btnCheckEmailConfig"
        Me.btnCheckEmailConfig.Dock = DockStyle.Top
        Me.btnCheckEmailConfig.Text = "Check Email Config"
        Me.PanelControl9.Controls.Add(Me.btnCheckEmailConfig)
        Me.btnAddItems.Name = "btnAddItems"
        Me.btnAddItems.Dock = DockStyle.Top
        Me.btnAddItems.Text = "Add Items"
        Me.PanelControl9.Controls.Add(Me.btnAddItems)
        Me.nbiParameters.Caption = "Parameters"
        Me.NavBarControlMain.Items.Add(Me.nbiParameters)
        Me.nbiGroupStandard.ItemLinks.Add(Me.nbiParameters)
        Me.PanelControl10.Name = "PanelControl10"
        Me.PanelControl10.Dock = DockStyle.Top
        Me.ViewParameterExampleGroup.Controls.Add(Me.PanelControl10)
        Me.txtNumberOfParameterPages.Name = "txtNumberOfParameterPages"
        Me.txtNumberOfParameterPages.Dock = DockStyle.Top
        Me.PanelControl10.Controls.Add(Me.txtNumberOfParameterPages)
        Me.LabelControl17.Name = "LabelControl17"
        Me.LabelControl17.Dock = DockStyle.Top
        Me.PanelControl10.Controls.Add(Me.LabelControl17)
        Me.ParameterScrollableControl.Name = "ParameterScrollableControl"
        Me.ParameterScrollableControl.Dock = DockStyle.Fill
        Me.ViewParameterExampleGroup.Controls.Add(Me.ParameterScrollableControl)
        Me.PanelJob.Name = "PanelJob"
        Me.PanelJob.Dock = DockStyle.Fill
        Me.NavPaneParameters.Controls.Add(Me.PanelJob)
        Me.l.RepositoryItems.Add(Me.cmbDefaultControls)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit3)
        Me.baritemDefaultControl.Caption = "baritem Default Control"
        Me.l.Items.Add(Me.baritemDefaultControl)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.baritemDefaultControl)
        Me.l.RepositoryItems.Add(Me.RepositoryItemCheckEdit1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemRadioGroup1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit4)
        Me.l.RepositoryItems.Add(Me.RepositoryItemRadioGroup2)
        Me.chkDefaultDetails.Caption = "Default Details"
        Me.l.Items.Add(Me.chkDefaultDetails)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultDetails)
        Me.chkDefaultSummary.Caption = "Default Summary"
        Me.l.Items.Add(Me.chkDefaultSummary)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultSummary)
        Me.chkDefaultPivot.Caption = "Default Pivot"
        Me.l.Items.Add(Me.chkDefaultPivot)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultPivot)
        Me.chkDefaultTotals.Caption = "Default Totals"
        Me.l.Items.Add(Me.chkDefaultTotals)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultTotals)
        Me.chkDefaultCharting.Caption = "Default Charting"
        Me.l.Items.Add(Me.chkDefaultCharting)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultCharting)
        Me.chkDefaultGauges.Caption = "Default Gauges"
        Me.l.Items.Add(Me.chkDefaultGauges)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultGauges)
        Me.chkDefaultMaps.Caption = "Default Maps"
        Me.l.Items.Add(Me.chkDefaultMaps)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultMaps)
        Me.chkDefaultVisualize.Caption = "Default Visualize"
        Me.l.Items.Add(Me.chkDefaultVisualize)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultVisualize)
        Me.chkDefaultFinishedReporting.Caption = "Default Finished Reporting"
        Me.l.Items.Add(Me.chkDefaultFinishedReporting)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkDefaultFinishedReporting)
        Me.nbiFinishedReportingViewer.Caption = "Finished Reporting Viewer"
        Me.NavBarControlMain.Items.Add(Me.nbiFinishedReportingViewer)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiFinishedReportingViewer)
        Me.nbiFinishedReportingDesigner.Caption = "Finished Reporting Designer"
        Me.NavBarControlMain.Items.Add(Me.nbiFinishedReportingDesigner)
        Me.nbiGroupSettings.ItemLinks.Add(Me.nbiFinishedReportingDesigner)
        Me.txtSQLAdvancedDetails.Name = "txtSQLAdvancedDetails"
        Me.txtSQLAdvancedDetails.Dock = DockStyle.Fill
        Me.SplitContainerControl11.Panel2.Controls.Add(Me.txtSQLAdvancedDetails)
        Me.SplitContainerControl11.Name = "SplitContainerControl11"
        Me.SplitContainerControl11.Dock = DockStyle.Fill
        Me.NavPageAdvQuery.Controls.Add(Me.SplitContainerControl11)
        Me.tvAdvQueryFields.Name = "tvAdvQueryFields"
        Me.tvAdvQueryFields.Dock = DockStyle.Fill
        Me.SplitContainerControl11.Panel1.Controls.Add(Me.tvAdvQueryFields)
        Me.TreeListColumn3.Caption = "Tree List Column3"
        Me.tvAdvQueryFields.Columns.Add(Me.TreeListColumn3)
        Me.AdvancedQueryCategory.Text = "Advanced Query Category"
        Me.l.PageCategories.Add(Me.AdvancedQueryCategory)
        Me.chkAutoComplete.Caption = "Auto Complete"
        Me.l.Items.Add(Me.chkAutoComplete)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkAutoComplete)
        Me.chkAdvQueryWordWrap.Caption = "Adv Query Word Wrap"
        Me.l.Items.Add(Me.chkAdvQueryWordWrap)
        Me.rbnPageGroupRemoveFRandVis.ItemLinks.Add(Me.chkAdvQueryWordWrap)
        Me.rbnPageAdvQueryOptions.Name = "rbnPageAdvQueryOptions"
        Me.rbnPageAdvQueryOptions.Text = "Adv Query Options"
        Me.AdvancedQueryCategory.Pages.Add(Me.rbnPageAdvQueryOptions)
        Me.rbnPageGroupQueryOptions.Name = "rbnPageGroupQueryOptions"
        Me.rbnPageGroupQueryOptions.Text = "Query Options"
        Me.rbnPageAdvQueryOptions.Groups.Add(Me.rbnPageGroupQueryOptions)
        Me.btnAdvQueryUndo.Caption = "Adv Query Undo"
        Me.l.Items.Add(Me.btnAdvQueryUndo)
        Me.rbnPageGroupQueryOptions.ItemLinks.Add(Me.btnAdvQueryUndo)
        Me.btnAdvQueryRedo.Caption = "Adv Query Redo"
        Me.l.Items.Add(Me.btnAdvQueryRedo)
        Me.rbnPageGroupQueryOptions.ItemLinks.Add(Me.btnAdvQueryRedo)
        Me.rbnPageGroupAdvTextOptions.Name = "rbnPageGroupAdvTextOptions"
        Me.rbnPageGroupAdvTextOptions.Text = "Adv Text Options"
        Me.rbnPageAdvQueryOptions.Groups.Add(Me.rbnPageGroupAdvTextOptions)
        Me.btnAdvQueryCopy.Caption = "Adv Query Copy"
        Me.l.Items.Add(Me.btnAdvQueryCopy)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAdvQueryCopy)
        Me.btnAdvQueryPaste.Caption = "Adv Query Paste"
        Me.l.Items.Add(Me.btnAdvQueryPaste)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAdvQueryPaste)
        Me.btnAdvQueryCut.Caption = "Adv Query Cut"
        Me.l.Items.Add(Me.btnAdvQueryCut)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAdvQueryCut)
        Me.PanelControl12.Name = "PanelControl12"
        Me.PanelControl12.Dock = DockStyle.Top
        Me.NavPageAdvQuery.Controls.Add(Me.PanelControl12)
        Me.lblAdvQueryStatus.Name = "lblAdvQueryStatus"
        Me.lblAdvQueryStatus.Dock = DockStyle.Top
        Me.PanelControl12.Controls.Add(Me.lblAdvQueryStatus)
        Me.chkAutoCompleteFilterContains.Caption = "Auto Complete Filter Contains"
        Me.l.Items.Add(Me.chkAutoCompleteFilterContains)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.chkAutoCompleteFilterContains)
        Me.chkAutoCompleteFilterStartsWith.Caption = "Auto Complete Filter Starts With"
        Me.l.Items.Add(Me.chkAutoCompleteFilterStartsWith)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.chkAutoCompleteFilterStartsWith)
        Me.btnAtTodayXYearsAgo.Caption = "At Today XYears Ago"
        Me.l.Items.Add(Me.btnAtTodayXYearsAgo)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtTodayXYearsAgo)
        Me.btnViewSqlQuery.Caption = "View Sql Query"
        Me.l.Items.Add(Me.btnViewSqlQuery)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnViewSqlQuery)
        Me.SplitContainerControl8.Name = "SplitContainerControl8"
        Me.SplitContainerControl8.Dock = DockStyle.Fill
        Me.grpVDMVariableFilters.Controls.Add(Me.SplitContainerControl8)
        Me.lstVariableFilters.Name = "lstVariableFilters"
        Me.lstVariableFilters.Dock = DockStyle.Fill
        Me.SplitContainerControl8.Panel1.Controls.Add(Me.lstVariableFilters)
        Me.PanelControl13.Name = "PanelControl13"
        Me.PanelControl13.Dock = DockStyle.Fill
        Me.SplitContainerControl8.Panel2.Controls.Add(Me.PanelControl13)
        Me.btnNewVariableFilter.Name = "btnNewVariableFilter"
        Me.btnNewVariableFilter.Dock = DockStyle.Top
        Me.btnNewVariableFilter.Text = "New Variable Filter"
        Me.PanelControl13.Controls.Add(Me.btnNewVariableFilter)
        Me.btnRemoveVariableFilter.Name = "btnRemoveVariableFilter"
        Me.btnRemoveVariableFilter.Dock = DockStyle.Top
        Me.btnRemoveVariableFilter.Text = "Remove Variable Filter"
        Me.PanelControl13.Controls.Add(Me.btnRemoveVariableFilter)
        Me.PropertyGridVariableFilters.Name = "PropertyGridVariableFilters"
        Me.PropertyGridVariableFilters.Dock = DockStyle.Fill
        Me.PanelControl13.Controls.Add(Me.PropertyGridVariableFilters)
        Me.btnAddParameter.Name = "btnAddParameter"
        Me.btnAddParameter.Dock = DockStyle.Top
        Me.btnAddParameter.Text = "Add Parameter"
        Me.PanelControl7.Controls.Add(Me.btnAddParameter)
        Me.btnRemoveParameter.Name = "btnRemoveParameter"
        Me.btnRemoveParameter.Dock = DockStyle.Top
        Me.btnRemoveParameter.Text = "Remove Parameter"
        Me.PanelControl7.Controls.Add(Me.btnRemoveParameter)
        Me.PanelLinking.Name = "PanelLinking"
        Me.PanelLinking.Dock = DockStyle.Fill
        Me.SplitContainerControl12.Panel1.Controls.Add(Me.PanelLinking)
        Me.SplitContainerControl12.Name = "SplitContainerControl12"
        Me.SplitContainerControl12.Dock = DockStyle.Fill
        Me.NavPageLinking.Controls.Add(Me.SplitContainerControl12)
        Me.NavPageLinking.Controls.Add(Me.pnlLinkingLegend)
        Me.PropertyGridTable.Name = "PropertyGridTable"
        Me.PropertyGridTable.Dock = DockStyle.Fill
        Me.SplitContainerControl12.Panel2.Controls.Add(Me.PropertyGridTable)
        Me.btnAddTable.Name = "btnAddTable"
        Me.btnAddTable.Dock = DockStyle.Right
        Me.btnAddTable.Text = "Add Table"
        Me.PanelControl7.Controls.Add(Me.btnAddTable)
        Me.btnAtFirstDayThisMonth.Caption = "At First Day This Month"
        Me.l.Items.Add(Me.btnAtFirstDayThisMonth)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtFirstDayThisMonth)
        Me.btnAtLastDayThisMonth.Caption = "At Last Day This Month"
        Me.l.Items.Add(Me.btnAtLastDayThisMonth)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtLastDayThisMonth)
        Me.btnAtLastDayXMonthsAgo.Caption = "At Last Day XMonths Ago"
        Me.l.Items.Add(Me.btnAtLastDayXMonthsAgo)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtLastDayXMonthsAgo)
        Me.btnAtLastDayXMonthsOut.Caption = "At Last Day XMonths Out"
        Me.l.Items.Add(Me.btnAtLastDayXMonthsOut)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtLastDayXMonthsOut)
        Me.tvFiles.Name = "tvFiles"
        Me.tvFiles.Dock = DockStyle.Fill
        Me.SplitContainerControl12.Panel2.Controls.Add(Me.tvFiles)
        Me.tbFSGS.Name = "tbFSGS"
        Me.tbFSGS.Dock = DockStyle.Fill
        Me.NavPageFSGS.Controls.Add(Me.tbFSGS)
        Me.tbPageFilter.Name = "tbPageFilter"
        Me.tbPageFilter.Text = "Page Filter"
        Me.tbFSGS.TabPages.Add(Me.tbPageFilter)
        Me.XtraTabPage3.Name = "XtraTabPage3"
        Me.XtraTabPage3.Text = "Xtra Tab Page3"
        Me.tbFSGS.TabPages.Add(Me.XtraTabPage3)
        Me.txtHaving.Name = "txtHaving"
        Me.txtHaving.Dock = DockStyle.Top
        Me.XtraTabPage3.Controls.Add(Me.txtHaving)
        Me.l.RepositoryItems.Add(Me.RepositoryItemPopupContainerEdit1)
        Me.TLFilter.Name = "TLFilter"
        Me.TLFilter.Dock = DockStyle.Fill
        Me.tbPageFilter.Controls.Add(Me.TLFilter)
        Me.colFilter.Caption = "Field"
        Me.colFilter.ColumnEdit = Me.cmbFilterFields
        Me.colFilter.Visible = True
        Me.TLFilter.Columns.Add(Me.colFilter)
        Me.ColOp.Caption = "Operator"
        Me.ColOp.ColumnEdit = Me.cmbOperators
        Me.ColOp.Visible = True
        Me.TLFilter.Columns.Add(Me.ColOp)
        Me.cmbOperators.Items.AddRange(New DevExpress.XtraEditors.Controls.ImageComboBoxItem() {New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Equals", "Equals", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Does not equal", "Does not equal", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Less than", "Less than", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Less than or equal to", "Less than or equal to", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Greater than", "Greater than", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Greater than or equal to", "Greater than or equal to", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is any of", "Is any of", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is none of", "Is none of", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Starts with", "Starts with", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Ends with", "Ends with", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Contains", "Contains", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Does not start with", "Does not start with", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Does not end with", "Does not end with", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Does not contain", "Does not contain", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is null", "Is null", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is not null", "Is not null", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is between", "Is between", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Is not between", "Is not between", -1)})
        Me.ColFilterValue.Caption = "Value"
        Me.ColFilterValue.ColumnEdit = Me.btnValueText
        Me.ColFilterValue.Visible = True
        Me.TLFilter.Columns.Add(Me.ColFilterValue)
        Me.btnValueText.Buttons.Clear()
        Me.btnValueText.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Plus))
        Me.ColFilterAndOr.Caption = "And/Or"
        Me.ColFilterAndOr.ColumnEdit = Me.cmbAndOr
        Me.ColFilterAndOr.Visible = True
        Me.TLFilter.Columns.Add(Me.ColFilterAndOr)
        Me.cmbAndOr.Items.AddRange(New Object() {"And", "Or"})
        Me.colAddFilter.Caption = "col Add Filter"
        Me.colAddFilter.ColumnEdit = Me.btnAddFilter
        Me.colAddFilter.Visible = True
        Me.TLFilter.Columns.Add(Me.colAddFilter)
        Me.btnAddFilter.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.btnAddFilter.Buttons.Clear()
        Me.btnAddFilter.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Plus), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Minus), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.OutdentIndent), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.MoveUp)})
        Me.l.RepositoryItems.Add(Me.btnAddFilter)
        Me.l.RepositoryItems.Add(Me.txtFilterValue)
        Me.l.RepositoryItems.Add(Me.cmbAndOr)
        Me.l.RepositoryItems.Add(Me.btnValueText)
        Me.PopupMenuReservedWordsDates.Ribbon = Me.l
        Me.l.RepositoryItems.Add(Me.cmbOperators)
        Me.l.RepositoryItems.Add(Me.cmbFilterFields)
        Me.BarSubReservedWords.Caption = "Sub Reserved Words"
        Me.l.Items.Add(Me.BarSubReservedWords)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BarSubReservedWords)
        Me.BarSubDates.Caption = "Sub Dates"
        Me.l.Items.Add(Me.BarSubDates)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BarSubDates)
        Me.BarSubEnvironment.Caption = "Sub Environment"
        Me.l.Items.Add(Me.BarSubEnvironment)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BarSubEnvironment)
        Me.BarSubFields.Caption = "Sub Fields"
        Me.l.Items.Add(Me.BarSubFields)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BarSubFields)
        Me.btnAddList.Caption = "Add List"
        Me.l.Items.Add(Me.btnAddList)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAddList)
        Me.TLFilterMenu.Ribbon = Me.l
        Me.TLFilterMenu.ItemLinks.Add(Me.BarSubFields)
        Me.TLFilterMenu.ItemLinks.Add(Me.BarSubParameters)
        Me.BarSubParameters.Caption = "Sub Parameters"
        Me.l.Items.Add(Me.BarSubParameters)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BarSubParameters)
        Me.PanelControl4.Name = "PanelControl4"
        Me.PanelControl4.Dock = DockStyle.Top
        Me.tbPageFilter.Controls.Add(Me.PanelControl4)
        Me.PanelExpressionFilter.Name = "PanelExpressionFilter"
        Me.PanelExpressionFilter.Dock = DockStyle.Top
        Me.tbPageFilter.Controls.Add(Me.PanelExpressionFilter)
        Me.SplitterControl1.Name = "SplitterControl1"
        Me.SplitterControl1.Dock = DockStyle.Top
        Me.PanelExpressionFilter.Controls.Add(Me.SplitterControl1)
        Me.PanelControl15.Name = "PanelControl15"
        Me.PanelControl15.Dock = DockStyle.Top
        Me.tbPageFilter.Controls.Add(Me.PanelControl15)
        Me.SplitterControl2.Name = "SplitterControl2"
        Me.SplitterControl2.Dock = DockStyle.Top
        Me.PanelControl15.Controls.Add(Me.SplitterControl2)
        Me.PanelControl5.Name = "PanelControl5"
        Me.PanelControl5.Dock = DockStyle.Top
        Me.XtraTabPage3.Controls.Add(Me.PanelControl5)
        Me.btnAddmasterDeskList.Caption = "Addmaster Desk List"
        Me.l.Items.Add(Me.btnAddmasterDeskList)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAddmasterDeskList)
        Me.TLGrouping.Name = "TLGrouping"
        Me.TLGrouping.Dock = DockStyle.Fill
        Me.PanelControl5.Controls.Add(Me.TLGrouping)
        Me.ColGroup.Caption = "Group"
        Me.ColGroup.ColumnEdit = Me.cmbGroup
        Me.ColGroup.Visible = True
        Me.TLGrouping.Columns.Add(Me.ColGroup)
        Me.l.RepositoryItems.Add(Me.btnAddRemoveGroup)
        Me.l.RepositoryItems.Add(Me.RepositoryItemImageComboBox1)
        Me.colOption.Caption = "Option"
        Me.colOption.ColumnEdit = Me.cmbGroupOption
        Me.colOption.Visible = True
        Me.TLGrouping.Columns.Add(Me.colOption)
        Me.cmbGroupOption.Items.AddRange(New DevExpress.XtraEditors.Controls.ImageComboBoxItem() {New DevExpress.XtraEditors.Controls.ImageComboBoxItem("None", "None", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Quarter", "Quarter", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Year/Quarter", "Year/Quarter", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Month", "Month", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Month/Year", "Month/Year", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Year", "Year", -1)})
        Me.colGroupReturnedName.Caption = "Returned Name"
        Me.colGroupReturnedName.ColumnEdit = Me.txtReturnedNameGroup
        Me.colGroupReturnedName.Visible = True
        Me.TLGrouping.Columns.Add(Me.colGroupReturnedName)
        Me.ColAddRemoveGroup.Caption = "Col Add Remove Group"
        Me.ColAddRemoveGroup.ColumnEdit = Me.btnAddRemoveGroup
        Me.ColAddRemoveGroup.Visible = True
        Me.TLGrouping.Columns.Add(Me.ColAddRemoveGroup)
        Me.btnAddRemoveGroup.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.btnAddRemoveGroup.Buttons.Clear()
        Me.btnAddRemoveGroup.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.OK), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Close), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Up), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Down)})
        Me.l.RepositoryItems.Add(Me.cmbGroupOption)
        Me.l.RepositoryItems.Add(Me.cmbGroup)
        Me.TLSummary.Name = "TLSummary"
        Me.TLSummary.Dock = DockStyle.Fill
        Me.PanelControl16.Controls.Add(Me.TLSummary)
        Me.ColSummaryField.Caption = "Summary Field"
        Me.ColSummaryField.ColumnEdit = Me.CmbSummaryField
        Me.ColSummaryField.Visible = True
        Me.TLSummary.Columns.Add(Me.ColSummaryField)
        Me.l.RepositoryItems.Add(Me.CmbSummaryField)
        Me.ColFunction.Caption = "Function"
        Me.ColFunction.ColumnEdit = Me.CmbFunction
        Me.ColFunction.Visible = True
        Me.TLSummary.Columns.Add(Me.ColFunction)
        Me.CmbFunction.Items.AddRange(New DevExpress.XtraEditors.Controls.ImageComboBoxItem() {New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Sum", "Sum", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Count", "Count", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Avg", "Avg", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Min", "Min", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("Max", "Max", -1)})
        Me.l.RepositoryItems.Add(Me.CmbFunction)
        Me.ColReturnedName.Caption = "Returned Name"
        Me.ColReturnedName.ColumnEdit = Me.txtReturnedNameSummary
        Me.ColReturnedName.Visible = True
        Me.TLSummary.Columns.Add(Me.ColReturnedName)
        Me.ColAddRemoveSummary.Caption = "Col Add Remove Summary"
        Me.ColAddRemoveSummary.ColumnEdit = Me.BtnAddRemoveSummary
        Me.ColAddRemoveSummary.Visible = True
        Me.TLSummary.Columns.Add(Me.ColAddRemoveSummary)
        Me.BtnAddRemoveSummary.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.BtnAddRemoveSummary.Buttons.Clear()
        Me.BtnAddRemoveSummary.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.OK), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Close), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Up), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Down)})
        Me.l.RepositoryItems.Add(Me.BtnAddRemoveSummary)
        Me.SplitterControl3.Name = "SplitterControl3"
        Me.SplitterControl3.Dock = DockStyle.Top
        Me.PanelControl5.Controls.Add(Me.SplitterControl3)
        Me.PanelControl16.Name = "PanelControl16"
        Me.PanelControl16.Dock = DockStyle.Top
        Me.XtraTabPage3.Controls.Add(Me.PanelControl16)
        Me.PanelControl3.Name = "PanelControl3"
        Me.PanelControl3.Dock = DockStyle.Top
        Me.XtraTabPage3.Controls.Add(Me.PanelControl3)
        Me.SplitterControl4.Name = "SplitterControl4"
        Me.SplitterControl4.Dock = DockStyle.Top
        Me.PanelControl3.Controls.Add(Me.SplitterControl4)
        Me.TLSorting.Name = "TLSorting"
        Me.TLSorting.Dock = DockStyle.Fill
        Me.PanelControl3.Controls.Add(Me.TLSorting)
        Me.colSortField.Caption = "Sort Field"
        Me.colSortField.ColumnEdit = Me.cmbSortFields
        Me.colSortField.Visible = True
        Me.TLSorting.Columns.Add(Me.colSortField)
        Me.l.RepositoryItems.Add(Me.cmbSortFields)
        Me.ColSortType.Caption = "Col Sort Type"
        Me.ColSortType.ColumnEdit = Me.cmbSortTypes
        Me.ColSortType.Visible = True
        Me.TLSorting.Columns.Add(Me.ColSortType)
        Me.cmbSortTypes.Items.AddRange(New DevExpress.XtraEditors.Controls.ImageComboBoxItem() {New DevExpress.XtraEditors.Controls.ImageComboBoxItem("ASC", "ASC", -1), New DevExpress.XtraEditors.Controls.ImageComboBoxItem("DESC", "DESC", -1)})
        Me.l.RepositoryItems.Add(Me.cmbSortTypes)
        Me.ColAddRemoveSort.Caption = "Col Add Remove Sort"
        Me.ColAddRemoveSort.ColumnEdit = Me.btnAddRemoveSort
        Me.ColAddRemoveSort.Visible = True
        Me.TLSorting.Columns.Add(Me.ColAddRemoveSort)
        Me.btnAddRemoveSort.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.btnAddRemoveSort.Buttons.Clear()
        Me.btnAddRemoveSort.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Plus), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Minus), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Up), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Down)})
        Me.l.RepositoryItems.Add(Me.btnAddRemoveSort)
        Me.l.RepositoryItems.Add(Me.txtReturnedNameSummary)
        Me.btnApplyFilterGroup.Name = "btnApplyFilterGroup"
        Me.btnApplyFilterGroup.Dock = DockStyle.Top
        Me.btnApplyFilterGroup.Text = "Apply Filter Group"
        Me.PanelControl7.Controls.Add(Me.btnApplyFilterGroup)
        Me.BtnUpdateFilterGroupMenu.Caption = "Update Filter Group Menu"
        Me.l.Items.Add(Me.BtnUpdateFilterGroupMenu)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BtnUpdateFilterGroupMenu)
        Me.txtFilterStatement.Name = "txtFilterStatement"
        Me.txtFilterStatement.Dock = DockStyle.Fill
        Me.tbPageFilter.Controls.Add(Me.txtFilterStatement)
        Me.NbiViewErrors.Caption = "View Errors"
        Me.NavBarControlMain.Items.Add(Me.NbiViewErrors)
        Me.nbiGroupSettings.ItemLinks.Add(Me.NbiViewErrors)
        Me.NavPageViewErrors.Name = "NavPageViewErrors"
        Me.NavPageViewErrors.Caption = "View Errors"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageViewErrors)
        Me.GridViewErrors.Name = "GridViewErrors"
        Me.GridViewErrors.Dock = DockStyle.Fill
        Me.NavPageViewErrors.Controls.Add(Me.GridViewErrors)
        Me.GridViewErrors.MainView = Me.GridView5
        Me.GridViewErrors.ViewCollection.Add(Me.GridView5)
        Me.GridViewErrors.ViewCollection.Add(Me.CardView2)
        Me.txtDataSetFilter.Name = "txtDataSetFilter"
        Me.txtDataSetFilter.Dock = DockStyle.Fill
        Me.PanelExpressionFilter.Controls.Add(Me.txtDataSetFilter)
        Me.l.RepositoryItems.Add(Me.txtReturnedNameGroup)
        Me.chkReplaceNumericNulls.Caption = "Replace Numeric Nulls"
        Me.l.Items.Add(Me.chkReplaceNumericNulls)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.chkReplaceNumericNulls)
        Me.BtnCreateEditValueList.Caption = "Create Edit Value List"
        Me.l.Items.Add(Me.BtnCreateEditValueList)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BtnCreateEditValueList)
        Me.tvColumnDescription.Caption = "Description Filter"
        Me.tvColumnDescription.FieldName = "tvColumnDescription"
        Me.tvFiles.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {Me.TreeListColumn1, Me.tvColumnDescription})
        Me.SplitContainerParameterDescription.Name = "SplitContainerParameterDescription"
        Me.SplitContainerParameterDescription.Dock = DockStyle.Fill
        Me.NavPageViewErrors.Controls.Add(Me.SplitContainerParameterDescription)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit5)
        Me.btnAtTodayXYearsOut.Caption = "At Today XYears Out"
        Me.l.Items.Add(Me.btnAtTodayXYearsOut)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtTodayXYearsOut)
        Me.btnAtTodayXMonthsAgo.Caption = "At Today XMonths Ago"
        Me.l.Items.Add(Me.btnAtTodayXMonthsAgo)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtTodayXMonthsAgo)
        Me.btnAtTodayXMonthsOut.Caption = "At Today XMonths Out"
        Me.l.Items.Add(Me.btnAtTodayXMonthsOut)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtTodayXMonthsOut)
        Me.brlcCacheFunctions.Caption = "brlc Cache Functions"
        Me.l.Items.Add(Me.brlcCacheFunctions)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.brlcCacheFunctions)
        Me.chkINORDER.Caption = "INORDER"
        Me.l.Items.Add(Me.chkINORDER)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.chkINORDER)
        Me.BtnSaveEncrypted.Caption = "Save Encrypted"
        Me.l.Items.Add(Me.BtnSaveEncrypted)
        Me.fileRibbonPageGroup.ItemLinks.Add(Me.BtnSaveEncrypted)
        Me.BtnRebuildVoV.Name = "BtnRebuildVoV"
        Me.BtnRebuildVoV.Dock = DockStyle.Bottom
        Me.BtnRebuildVoV.Text = "Rebuild Vo V"
        Me.PanelVoVs.Controls.Add(Me.BtnRebuildVoV)
        Me.btnAtWRUsername.Caption = "At WRUsername"
        Me.l.Items.Add(Me.btnAtWRUsername)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtWRUsername)
        Me.btnAtWRRole.Caption = "At WRRole"
        Me.l.Items.Add(Me.btnAtWRRole)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtWRRole)
        Me.btnAtWREmail.Caption = "At WREmail"
        Me.l.Items.Add(Me.btnAtWREmail)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.btnAtWREmail)
        Me.chkSelectTop.Caption = "Select Top"
        Me.l.Items.Add(Me.chkSelectTop)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.chkSelectTop)
        Me.BtnAddNewGrid.Caption = "Add New Grid"
        Me.l.Items.Add(Me.BtnAddNewGrid)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BtnAddNewGrid)
        Me.BtnRemoveGrid.Caption = "Remove Grid"
        Me.l.Items.Add(Me.BtnRemoveGrid)
        Me.rbnPageGroupAdvTextOptions.ItemLinks.Add(Me.BtnRemoveGrid)
        Me.GridCategory.Text = "Grid Category"
        Me.l.PageCategories.Add(Me.GridCategory)
        Me.RbnPageGridOptions.Name = "RbnPageGridOptions"
        Me.RbnPageGridOptions.Text = "Grid Options"
        Me.GridCategory.Pages.Add(Me.RbnPageGridOptions)
        Me.RbnPageGroupGrid.Name = "RbnPageGroupGrid"
        Me.RbnPageGroupGrid.Text = "Grid"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGroupGrid)
        Me.BarEditItemCmbGrid.Caption = "Edit Item Cmb Grid"
        Me.l.Items.Add(Me.BarEditItemCmbGrid)
        Me.RbnPageGroupGrid.ItemLinks.Add(Me.BarEditItemCmbGrid)
        Me.l.RepositoryItems.Add(Me.CmbGrids)
        Me.BtnExpandAllGroups.Caption = "Expand All Groups"
        Me.l.Items.Add(Me.BtnExpandAllGroups)
        Me.RbnPageGroupGrid.ItemLinks.Add(Me.BtnExpandAllGroups)
        Me.RbnPageGridGrouping.Name = "RbnPageGridGrouping"
        Me.RbnPageGridGrouping.Text = "Page Griding"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGridGrouping)
        Me.BtnClearAllGroups.Caption = "Clear All Groups"
        Me.l.Items.Add(Me.BtnClearAllGroups)
        Me.RbnPageGridGrouping.ItemLinks.Add(Me.BtnClearAllGroups)
        Me.BtnCollapseAllGroups.Caption = "Collapse All Groups"
        Me.l.Items.Add(Me.BtnCollapseAllGroups)
        Me.RbnPageGridGrouping.ItemLinks.Add(Me.BtnCollapseAllGroups)
        Me.BtnShowFindPanel.Caption = "Show Find Panel"
        Me.l.Items.Add(Me.BtnShowFindPanel)
        Me.RbnPageGridGrouping.ItemLinks.Add(Me.BtnShowFindPanel)
        Me.BtnHideFindPanel.Caption = "Hide Find Panel"
        Me.l.Items.Add(Me.BtnHideFindPanel)
        Me.RbnPageGridGrouping.ItemLinks.Add(Me.BtnHideFindPanel)
        Me.BtnShowFilterEditor.Caption = "Show Filter Editor"
        Me.l.Items.Add(Me.BtnShowFilterEditor)
        Me.RbnPageGridGrouping.ItemLinks.Add(Me.BtnShowFilterEditor)
        Me.RbnPageGridFilter.Name = "RbnPageGridFilter"
        Me.RbnPageGridFilter.Text = "Page Grid Filter"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGridFilter)
        Me.BtnBestFitAllColumns.Caption = "Best Fit All Columns"
        Me.l.Items.Add(Me.BtnBestFitAllColumns)
        Me.RbnPageGridFilter.ItemLinks.Add(Me.BtnBestFitAllColumns)
        Me.BtnBestFitColumn.Caption = "Best Fit Column"
        Me.l.Items.Add(Me.BtnBestFitColumn)
        Me.RbnPageGridFilter.ItemLinks.Add(Me.BtnBestFitColumn)
        Me.BtnShowColumnChooser.Caption = "Show Column Chooser"
        Me.l.Items.Add(Me.BtnShowColumnChooser)
        Me.RbnPageGridFilter.ItemLinks.Add(Me.BtnShowColumnChooser)
        Me.RbnPageGridColumns.Name = "RbnPageGridColumns"
        Me.RbnPageGridColumns.Text = "Page Grid Columns"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGridColumns)
        Me.BtnShowAutoFilter.Caption = "Show Auto Filter"
        Me.l.Items.Add(Me.BtnShowAutoFilter)
        Me.RbnPageGridColumns.ItemLinks.Add(Me.BtnShowAutoFilter)
        Me.BtnHideAutoFilter.Caption = "Hide Auto Filter"
        Me.l.Items.Add(Me.BtnHideAutoFilter)
        Me.RbnPageGridColumns.ItemLinks.Add(Me.BtnHideAutoFilter)
        Me.BtnClearFilter.Caption = "Clear Filter"
        Me.l.Items.Add(Me.BtnClearFilter)
        Me.RbnPageGridColumns.ItemLinks.Add(Me.BtnClearFilter)
        Me.GridCurrencyMenu.Caption = "Grid Currency Menu"
        Me.l.Items.Add(Me.GridCurrencyMenu)
        Me.RbnPageGridColumns.ItemLinks.Add(Me.GridCurrencyMenu)
        Me.RbnPageGridFormat.Name = "RbnPageGridFormat"
        Me.RbnPageGridFormat.Text = "Page Grid Format"
        Me.RbnPageGridOptions.Groups.Add(Me.RbnPageGridFormat)
        Me.BarSubItem1.Caption = "Sub Item1"
        Me.l.Items.Add(Me.BarSubItem1)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BarSubItem1)
        Me.BtnC0.Caption = "C0"
        Me.l.Items.Add(Me.BtnC0)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnC0)
        Me.BtnC2.Caption = "C2"
        Me.l.Items.Add(Me.BtnC2)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnC2)
        Me.MenuGridDate.Caption = "Grid Date"
        Me.l.Items.Add(Me.MenuGridDate)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.MenuGridDate)
        Me.BtnDate1.Caption = "Date1"
        Me.l.Items.Add(Me.BtnDate1)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate1)
        Me.BtnDate2.Caption = "Date2"
        Me.l.Items.Add(Me.BtnDate2)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate2)
        Me.BtnDate3.Caption = "Date3"
        Me.l.Items.Add(Me.BtnDate3)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate3)
        Me.BtnDate4.Caption = "Date4"
        Me.l.Items.Add(Me.BtnDate4)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate4)
        Me.BtnDate5.Caption = "Date5"
        Me.l.Items.Add(Me.BtnDate5)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate5)
        Me.BtnDate6.Caption = "Date6"
        Me.l.Items.Add(Me.BtnDate6)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate6)
        Me.BtnDate7.Caption = "Date7"
        Me.l.Items.Add(Me.BtnDate7)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnDate7)
        Me.MenuGridNumeric.Caption = "Grid Numeric"
        Me.l.Items.Add(Me.MenuGridNumeric)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.MenuGridNumeric)
        Me.BtnNumeric1.Caption = "Numeric1"
        Me.l.Items.Add(Me.BtnNumeric1)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnNumeric1)
        Me.BtnNumeric2.Caption = "Numeric2"
        Me.l.Items.Add(Me.BtnNumeric2)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnNumeric2)
        Me.BtnNumeric3.Caption = "Numeric3"
        Me.l.Items.Add(Me.BtnNumeric3)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnNumeric3)
        Me.BtnNumeric4.Caption = "Numeric4"
        Me.l.Items.Add(Me.BtnNumeric4)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnNumeric4)
        Me.MenuGridPercentage.Caption = "Grid Percentage"
        Me.l.Items.Add(Me.MenuGridPercentage)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.MenuGridPercentage)
        Me.BtnP1.Caption = "P1"
        Me.l.Items.Add(Me.BtnP1)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnP1)
        Me.BtnP2.Caption = "P2"
        Me.l.Items.Add(Me.BtnP2)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnP2)
        Me.BtnP3.Caption = "P3"
        Me.l.Items.Add(Me.BtnP3)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BtnP3)
        Me.BtnRemoveFromFavorites.Caption = "Remove From Favorites"
        Me.l.Items.Add(Me.BtnRemoveFromFavorites)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnRemoveFromFavorites)
        Me.BarEditItem1.Caption = "Edit Item1"
        Me.l.Items.Add(Me.BarEditItem1)
        Me.RbnPageGridFormat.ItemLinks.Add(Me.BarEditItem1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemTextEdit6)
        Me.BtnFindTable.Caption = "Find Table"
        Me.l.Items.Add(Me.BtnFindTable)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnFindTable)
        Me.BtnShowAllTables.Caption = "Show All Tables"
        Me.l.Items.Add(Me.BtnShowAllTables)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnShowAllTables)
        Me.BtnExpandAllTables.Caption = "Expand All Tables"
        Me.l.Items.Add(Me.BtnExpandAllTables)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnExpandAllTables)
        Me.BtnCollapseAllTables.Caption = "Collapse All Tables"
        Me.l.Items.Add(Me.BtnCollapseAllTables)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnCollapseAllTables)
        Me.BtnViewSchema.Caption = "View Schema"
        Me.l.Items.Add(Me.BtnViewSchema)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnViewSchema)
        Me.PMDatabase.Ribbon = Me.l
        Me.PMDatabase.ItemLinks.Add(Me.BtnConnect)
        Me.PMDatabase.ItemLinks.Add(Me.BtnDisconnect)
        Me.PMDatabase.ItemLinks.Add(Me.BtnLoadAllTables)
        Me.PMDatabase.ItemLinks.Add(Me.BtnExpandAllTables)
        Me.PMDatabase.ItemLinks.Add(Me.BtnCollapseAllTables)
        Me.PMDatabase.ItemLinks.Add(Me.BtnShowFavoriteDBTables)
        Me.PMDatabase.ItemLinks.Add(Me.BtnShowAllTables)
        Me.PMDatabase.ItemLinks.Add(Me.BtnFindTable)
        Me.PMDatabase.ItemLinks.Add(Me.BtnEditConnection)
        Me.PMTable.Ribbon = Me.l
        Me.PMTable.ItemLinks.Add(Me.BtnAddFavorite)
        Me.PMTable.ItemLinks.Add(Me.BtnRemoveFromFavorites)
        Me.PMTable.ItemLinks.Add(Me.BtnLoadAllTables)
        Me.PMTable.ItemLinks.Add(Me.BtnExpandAllTables)
        Me.PMTable.ItemLinks.Add(Me.BtnCollapseAllTables)
        Me.PMTable.ItemLinks.Add(Me.BtnShowFavoriteDBTables)
        Me.PMTable.ItemLinks.Add(Me.BtnShowAllTables)
        Me.PMTable.ItemLinks.Add(Me.BtnFindTable)
        Me.BtnConnect.Caption = "Connect"
        Me.l.Items.Add(Me.BtnConnect)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnConnect)
        Me.BtnShowFavoriteDBTables.Caption = "Show Favorite DBTables"
        Me.l.Items.Add(Me.BtnShowFavoriteDBTables)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnShowFavoriteDBTables)
        Me.RibbonPageGroupTablesAndFields.Name = "RibbonPageGroupTablesAndFields"
        Me.RibbonPageGroupTablesAndFields.Text = "Tables And Fields"
        Me.homeRibbonPage.Groups.Add(Me.RibbonPageGroupTablesAndFields)
        Me.LabelControl85.Name = "LabelControl85"
        Me.LabelControl85.Dock = DockStyle.Top
        Me.SplitContainerParameterDescription.Panel2.Controls.Add(Me.LabelControl85)
        Me.LabelControl84.Name = "LabelControl84"
        Me.LabelControl84.Dock = DockStyle.Top
        Me.SplitContainerParameterDescription.Panel2.Controls.Add(Me.LabelControl84)
        Me.lblAppInfoNextCheck.Name = "lblAppInfoNextCheck"
        Me.lblAppInfoNextCheck.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.lblAppInfoNextCheck)
        Me.lblAppInfoRegisterDAte.Name = "lblAppInfoRegisterDAte"
        Me.lblAppInfoRegisterDAte.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.lblAppInfoRegisterDAte)
        Me.lblAppInfoSite.Name = "lblAppInfoSite"
        Me.lblAppInfoSite.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.lblAppInfoSite)
        Me.lblAppInfoType.Name = "lblAppInfoType"
        Me.lblAppInfoType.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.lblAppInfoType)
        Me.lblAppInfoInstallationID.Name = "lblAppInfoInstallationID"
        Me.lblAppInfoInstallationID.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.lblAppInfoInstallationID)
        Me.LabelControl89.Name = "LabelControl89"
        Me.LabelControl89.Dock = DockStyle.Top
        Me.SplitContainerParameterDescription.Panel2.Controls.Add(Me.LabelControl89)
        Me.LabelControl88.Name = "LabelControl88"
        Me.LabelControl88.Dock = DockStyle.Top
        Me.SplitContainerParameterDescription.Panel2.Controls.Add(Me.LabelControl88)
        Me.LabelControl87.Name = "LabelControl87"
        Me.LabelControl87.Dock = DockStyle.Top
        Me.SplitContainerParameterDescription.Panel2.Controls.Add(Me.LabelControl87)
        Me.CmbVoVViews.Name = "CmbVoVViews"
        Me.CmbVoVViews.Dock = DockStyle.Top
        Me.colEnabled.Caption = "col Enabled"
        Me.colEnabled.ColumnEdit = Me.chkFilterEnabled
        Me.colEnabled.Visible = True
        Me.TLFilter.Columns.Add(Me.colEnabled)
        Me.l.RepositoryItems.Add(Me.chkFilterEnabled)
        Me.lblConnected.Caption = "Connected"
        Me.l.Items.Add(Me.lblConnected)
        Me.RibbonStatusBar.ItemLinks.Add(Me.lblConnected)
        Me.lblConnecting.Caption = "Connecting"
        Me.l.Items.Add(Me.lblConnecting)
        Me.RibbonStatusBar.ItemLinks.Add(Me.lblConnecting)
        Me.lblDisconnected.Caption = "Disconnected"
        Me.l.Items.Add(Me.lblDisconnected)
        Me.RibbonStatusBar.ItemLinks.Add(Me.lblDisconnected)
        Me.NavBarItemLogs.Text = "Logs"
        Me.NavBarMain.Items.Add(Me.NavBarItemLogs)
        Me.NavPageLogs.Name = "NavPageLogs"
        Me.NavPageLogs.Caption = "Logs"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageLogs)
        Me.GridSessionLogs.Name = "GridSessionLogs"
        Me.GridSessionLogs.Dock = DockStyle.Fill
        Me.XtraTabPage2.Controls.Add(Me.GridSessionLogs)
        Me.GridSessionLogs.MainView = Me.GridView7
        Me.GridSessionLogs.ViewCollection.Add(Me.GridView7)
        Me.GridSessionLogs.ViewCollection.Add(Me.CardView4)
        Me.TabLogs.Name = "TabLogs"
        Me.TabLogs.Dock = DockStyle.Fill
        Me.NavPageLogs.Controls.Add(Me.TabLogs)
        Me.XtraTabPage2.Name = "XtraTabPage2"
        Me.XtraTabPage2.Text = "Xtra Tab Page2"
        Me.TabLogs.TabPages.Add(Me.XtraTabPage2)
        Me.BtnEditConnection.Caption = "Edit Connection"
        Me.l.Items.Add(Me.BtnEditConnection)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnEditConnection)
        Me.BtnEditExistingConnection.Caption = "Edit Existing Connection"
        Me.l.Items.Add(Me.BtnEditExistingConnection)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnEditExistingConnection)
        Me.ColMDSOnly.Caption = "Col MDSOnly"
        Me.TLFilter.Columns.Add(Me.ColMDSOnly)
        Me.l.RepositoryItems.Add(Me.ChkMDSOnly)
        Me.BtnChangeViewConnections.Caption = "Change View Connections"
        Me.l.Items.Add(Me.BtnChangeViewConnections)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnChangeViewConnections)
        Me.BtnLoadAllTables.Caption = "Load All Tables"
        Me.l.Items.Add(Me.BtnLoadAllTables)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnLoadAllTables)
        Me.ChkAutoRefreshVisualize.Caption = "Auto Refresh Visualize"
        Me.l.Items.Add(Me.ChkAutoRefreshVisualize)
        Me.RbnPageGroupVisualizeSettings.ItemLinks.Add(Me.ChkAutoRefreshVisualize)
        Me.BarItemRefreshInterval.Caption = "Item Refresh Interval"
        Me.BarItemRefreshInterval.Edit = Me.TxtRefreshInterval
        Me.l.Items.Add(Me.BarItemRefreshInterval)
        Me.RbnPageGroupVisualizeSettings.ItemLinks.Add(Me.BarItemRefreshInterval)
        Me.l.RepositoryItems.Add(Me.TxtRefreshInterval)
        Me.BarStaticItem2.Caption = "Static Item2"
        Me.l.Items.Add(Me.BarStaticItem2)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BarStaticItem2)
        Me.VisualizeCategory.Text = "Visualize Category"
        Me.l.PageCategories.Add(Me.VisualizeCategory)
        Me.RbnPageVisualize.Name = "RbnPageVisualize"
        Me.RbnPageVisualize.Text = "Visualize"
        Me.VisualizeCategory.Pages.Add(Me.RbnPageVisualize)
        Me.RbnPageGroupVisualizeSettings.Name = "RbnPageGroupVisualizeSettings"
        Me.RbnPageGroupVisualizeSettings.Text = "Visualize Settings"
        Me.RbnPageVisualize.Groups.Add(Me.RbnPageGroupVisualizeSettings)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "1"
        Me.RbnPageVisualize.Groups.Add(Me.RibbonPageGroup1)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Dock = DockStyle.Top
        Me.XtraTabPage2.Controls.Add(Me.LblStatus)
        Me.BtnReactivate.Name = "BtnReactivate"
        Me.BtnReactivate.Dock = DockStyle.Top
        Me.BtnReactivate.Text = "Reactivate"
        Me.NavPageSettings.Controls.Add(Me.BtnReactivate)
        Me.BtnDeactivateLicense.Name = "BtnDeactivateLicense"
        Me.BtnDeactivateLicense.Dock = DockStyle.Top
        Me.BtnDeactivateLicense.Text = "Deactivate License"
        Me.NavPageSettings.Controls.Add(Me.BtnDeactivateLicense)
        Me.LabelControl90.Name = "LabelControl90"
        Me.LabelControl90.Dock = DockStyle.Top
        Me.NavPageSettings.Controls.Add(Me.LabelControl90)
        Me.BtnConvertLicense.Name = "BtnConvertLicense"
        Me.BtnConvertLicense.Dock = DockStyle.Top
        Me.BtnConvertLicense.Text = "Convert License"
        Me.NavPageSettings.Controls.Add(Me.BtnConvertLicense)
        Me.BtnViewLicenses.Name = "BtnViewLicenses"
        Me.BtnViewLicenses.Dock = DockStyle.Top
        Me.BtnViewLicenses.Text = "View Licenses"
        Me.NavPageSettings.Controls.Add(Me.BtnViewLicenses)
        Me.RbnPageQueryOptions.Name = "RbnPageQueryOptions"
        Me.RbnPageQueryOptions.Text = "Page Query Options"
        Me.rbnOptions.Groups.Add(Me.RbnPageQueryOptions)
        Me.RbnGroupExpressions.Name = "RbnGroupExpressions"
        Me.RbnGroupExpressions.Text = "Expressions"
        Me.rbnOptions.Groups.Add(Me.RbnGroupExpressions)
        Me.RbnPageGroupPostQuery.Name = "RbnPageGroupPostQuery"
        Me.RbnPageGroupPostQuery.Text = "Post Query"
        Me.rbnOptions.Groups.Add(Me.RbnPageGroupPostQuery)
        Me.BrlcDatabaseFunctions.Caption = "Brlc Database Functions"
        Me.l.Items.Add(Me.BrlcDatabaseFunctions)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.BrlcDatabaseFunctions)
        Me.ChkNativeSQL.Caption = "Native SQL"
        Me.l.Items.Add(Me.ChkNativeSQL)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.ChkNativeSQL)
        Me.ChkUseTableAlias.Caption = "Use Table Alias"
        Me.l.Items.Add(Me.ChkUseTableAlias)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.ChkUseTableAlias)
        Me.BtnRefreshLogs.Name = "BtnRefreshLogs"
        Me.BtnRefreshLogs.Dock = DockStyle.Top
        Me.BtnRefreshLogs.Text = "Refresh Logs"
        Me.PanelControl7.Controls.Add(Me.BtnRefreshLogs)
        Me.lblNETVersion.Name = "lblNETVersion"
        Me.lblNETVersion.Dock = DockStyle.Top
        Me.XtraTabPage2.Controls.Add(Me.lblNETVersion)
        Me.BtnOpenViewLocation.Caption = "Open View Location"
        Me.l.Items.Add(Me.BtnOpenViewLocation)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.BtnOpenViewLocation)
        Me.LblMDSView.Caption = "MDSView"
        Me.l.Items.Add(Me.LblMDSView)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.LblMDSView)
        Me.BtnInspectView.Caption = "Inspect View"
        Me.l.Items.Add(Me.BtnInspectView)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.BtnInspectView)
        Me.BtnCommunity.Caption = "Community"
        Me.l.Items.Add(Me.BtnCommunity)
        Me.RbnPageGroupPostQuery.ItemLinks.Add(Me.BtnCommunity)
        Me.RbnPageCommunity.Name = "RbnPageCommunity"
        Me.RbnPageCommunity.Text = "Community"
        Me.l.Pages.Add(Me.RbnPageCommunity)
        Me.RbnPageGroupSpecialInfo.Name = "RbnPageGroupSpecialInfo"
        Me.RbnPageGroupSpecialInfo.Text = "Special Info"
        Me.RbnPageCommunity.Groups.Add(Me.RbnPageGroupSpecialInfo)
        Me.BtnNews.Caption = "News"
        Me.l.Items.Add(Me.BtnNews)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BtnNews)
        Me.BtnAddDatabaseFile.Caption = "Add Database File"
        Me.l.Items.Add(Me.BtnAddDatabaseFile)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BtnAddDatabaseFile)
        Me.BtnRefreshDatabaseFile.Caption = "Refresh Database File"
        Me.l.Items.Add(Me.BtnRefreshDatabaseFile)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BtnRefreshDatabaseFile)
        Me.BtnEditDatabaseFile.Caption = "Edit Database File"
        Me.l.Items.Add(Me.BtnEditDatabaseFile)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BtnEditDatabaseFile)
        Me.BtnDeleteDatabaseFile.Caption = "Delete Database File"
        Me.l.Items.Add(Me.BtnDeleteDatabaseFile)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BtnDeleteDatabaseFile)
        Me.PMDatabaseFiles.Ribbon = Me.l
        Me.PMDatabaseFiles.ItemLinks.Add(Me.AddDBFileTextSubMenu)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnEditDatabaseFile)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnDeleteDatabaseFile)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnRefreshDatabaseFile)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnAppend)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnAddFavorite)
        Me.PMDatabaseFiles.ItemLinks.Add(Me.BtnRemoveFromFavorites)
        Me.ToggleParagraphAlignmentThaiDistributeItem1.Caption = "Toggle Paragraph Alignment Thai Distribute Item1"
        Me.l.Items.Add(Me.ToggleParagraphAlignmentThaiDistributeItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.ToggleParagraphAlignmentThaiDistributeItem1)
        Me.BarButtonGroup7.Caption = "Button Group7"
        Me.l.Items.Add(Me.BarButtonGroup7)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.BarButtonGroup7)
        Me.ChangeParagraphLineSpacingItem1.Caption = "Change Paragraph Line Spacing Item1"
        Me.l.Items.Add(Me.ChangeParagraphLineSpacingItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.ChangeParagraphLineSpacingItem1)
        Me.SetSingleParagraphSpacingItem1.Caption = "Set Single Paragraph Spacing Item1"
        Me.l.Items.Add(Me.SetSingleParagraphSpacingItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.SetSingleParagraphSpacingItem1)
        Me.SetSesquialteralParagraphSpacingItem1.Caption = "Set Sesquialteral Paragraph Spacing Item1"
        Me.l.Items.Add(Me.SetSesquialteralParagraphSpacingItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.SetSesquialteralParagraphSpacingItem1)
        Me.SetDoubleParagraphSpacingItem1.Caption = "Set Double Paragraph Spacing Item1"
        Me.l.Items.Add(Me.SetDoubleParagraphSpacingItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.SetDoubleParagraphSpacingItem1)
        Me.ShowLineSpacingFormItem1.Caption = "Show Line Spacing Form Item1"
        Me.l.Items.Add(Me.ShowLineSpacingFormItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.ShowLineSpacingFormItem1)
        Me.AddSpacingBeforeParagraphItem1.Caption = "Add Spacing Before Paragraph Item1"
        Me.l.Items.Add(Me.AddSpacingBeforeParagraphItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.AddSpacingBeforeParagraphItem1)
        Me.RemoveSpacingBeforeParagraphItem1.Caption = "Remove Spacing Before Paragraph Item1"
        Me.l.Items.Add(Me.RemoveSpacingBeforeParagraphItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.RemoveSpacingBeforeParagraphItem1)
        Me.AddSpacingAfterParagraphItem1.Caption = "Add Spacing After Paragraph Item1"
        Me.l.Items.Add(Me.AddSpacingAfterParagraphItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.AddSpacingAfterParagraphItem1)
        Me.RemoveSpacingAfterParagraphItem1.Caption = "Remove Spacing After Paragraph Item1"
        Me.l.Items.Add(Me.RemoveSpacingAfterParagraphItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.RemoveSpacingAfterParagraphItem1)
        Me.ChangeParagraphBackColorItem1.Caption = "Change Paragraph Back Color Item1"
        Me.l.Items.Add(Me.ChangeParagraphBackColorItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.ChangeParagraphBackColorItem1)
        Me.FindItem1.Caption = "Find Item1"
        Me.l.Items.Add(Me.FindItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.FindItem1)
        Me.ReplaceItem1.Caption = "Replace Item1"
        Me.l.Items.Add(Me.ReplaceItem1)
        Me.RbnPageGroupSpecialInfo.ItemLinks.Add(Me.ReplaceItem1)
        Me.RbnPageCatNotes.Text = "Page Cat Notes"
        Me.l.PageCategories.Add(Me.RbnPageCatNotes)
        Me.RbnPageNotes.Name = "RbnPageNotes"
        Me.RbnPageNotes.Text = "Notes"
        Me.RbnPageCatNotes.Pages.Add(Me.RbnPageNotes)
        Me.ClipboardRibbonPageGroup1.Name = "ClipboardRibbonPageGroup1"
        Me.ClipboardRibbonPageGroup1.Text = "Clipboard1"
        Me.RbnPageNotes.Groups.Add(Me.ClipboardRibbonPageGroup1)
        Me.FontRibbonPageGroup1.Name = "FontRibbonPageGroup1"
        Me.FontRibbonPageGroup1.Text = "Font1"
        Me.RbnPageNotes.Groups.Add(Me.FontRibbonPageGroup1)
        Me.ParagraphRibbonPageGroup1.Name = "ParagraphRibbonPageGroup1"
        Me.ParagraphRibbonPageGroup1.Text = "Paragraph1"
        Me.RbnPageNotes.Groups.Add(Me.ParagraphRibbonPageGroup1)
        Me.EditingRibbonPageGroup1.Name = "EditingRibbonPageGroup1"
        Me.EditingRibbonPageGroup1.Text = "Editing1"
        Me.RbnPageNotes.Groups.Add(Me.EditingRibbonPageGroup1)
        Me.SplitContainerDrillDown.Name = "SplitContainerDrillDown"
        Me.SplitContainerDrillDown.Dock = DockStyle.Fill
        Me.NavPageLogs.Controls.Add(Me.SplitContainerDrillDown)
        Me.GridControlDeepSeeDrillDown.Name = "GridControlDeepSeeDrillDown"
        Me.GridControlDeepSeeDrillDown.Dock = DockStyle.Fill
        Me.SplitContainerDrillDown.Panel1.Controls.Add(Me.GridControlDeepSeeDrillDown)
        Me.GridControlDeepSeeDrillDown.MainView = Me.GridView8
        Me.GridControlDeepSeeDrillDown.ViewCollection.Add(Me.GridView8)
        Me.GridControlDeepSeeDrillDown.ViewCollection.Add(Me.CardView5)
        Me.AddDBFileTextSubMenu.Caption = "Add DBFile Text Sub Menu"
        Me.l.Items.Add(Me.AddDBFileTextSubMenu)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.AddDBFileTextSubMenu)
        Me.AddDBFileTextSubMenu.ItemLinks.Add(Me.BtnAddDatabaseFile)
        Me.AddDBFileTextSubMenu.ItemLinks.Add(Me.BtnAddDatabaseFileFixedWidth)
        Me.AddDBFileTextSubMenu.ItemLinks.Add(Me.BtnAddDatabaseFileTextTemplate)
        Me.AddDBFileTextSubMenu.ItemLinks.Add(Me.BtnAddJSONFile)
        Me.BtnAddDatabaseFileFixedWidth.Caption = "Add Database File Fixed Width"
        Me.l.Items.Add(Me.BtnAddDatabaseFileFixedWidth)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnAddDatabaseFileFixedWidth)
        Me.BtnAddDatabaseFileTextTemplate.Caption = "Add Database File Text Template"
        Me.l.Items.Add(Me.BtnAddDatabaseFileTextTemplate)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnAddDatabaseFileTextTemplate)
        Me.LblNullValueText.Name = "LblNullValueText"
        Me.LblNullValueText.Dock = DockStyle.Top
        Me.SplitContainerDrillDown.Panel2.Controls.Add(Me.LblNullValueText)
        Me.TxtNullValueText.Name = "TxtNullValueText"
        Me.TxtNullValueText.Dock = DockStyle.Top
        Me.SplitContainerDrillDown.Panel2.Controls.Add(Me.TxtNullValueText)
        Me.TemplateTypesSubMenu.Caption = "Template Types Sub Menu"
        Me.l.Items.Add(Me.TemplateTypesSubMenu)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.TemplateTypesSubMenu)
        Me.BtnSaveTemplate.Caption = "Save Template"
        Me.l.Items.Add(Me.BtnSaveTemplate)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnSaveTemplate)
        Me.BtnFACSTemplate.Caption = "FACSTemplate"
        Me.l.Items.Add(Me.BtnFACSTemplate)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnFACSTemplate)
        Me.BtnCustomTemplate.Caption = "Custom Template"
        Me.l.Items.Add(Me.BtnCustomTemplate)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnCustomTemplate)
        Me.RbnPageCategoryCalendar.Text = "Page Category Calendar"
        Me.l.PageCategories.Add(Me.RbnPageCategoryCalendar)
        Me.BtnAddCommandTable.Caption = "Add Command Table"
        Me.l.Items.Add(Me.BtnAddCommandTable)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnAddCommandTable)
        Me.BtnEditCommandTable.Caption = "Edit Command Table"
        Me.l.Items.Add(Me.BtnEditCommandTable)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnEditCommandTable)
        Me.BtnDeleteCommandTable.Caption = "Delete Command Table"
        Me.l.Items.Add(Me.BtnDeleteCommandTable)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnDeleteCommandTable)
        Me.PopupMenu1.Ribbon = Me.l
        Me.PMCommandTables.Ribbon = Me.l
        Me.PMCommandTables.ItemLinks.Add(Me.BtnAddCommandTable)
        Me.PMCommandTables.ItemLinks.Add(Me.BtnImportCommandTable)
        Me.PMCommandTables.ItemLinks.Add(Me.BtnDeleteCommandTable)
        Me.PMCommandTables.ItemLinks.Add(Me.BtnEditCommandTable)
        Me.PMCommandTables.ItemLinks.Add(Me.BtnEditCommandTableDescription)
        Me.PMCommandTables.ItemLinks.Add(Me.BtnRenameCommandTable)
        Me.BtnRenameCommandTable.Caption = "Rename Command Table"
        Me.l.Items.Add(Me.BtnRenameCommandTable)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnRenameCommandTable)
        Me.BtnEditCommandTableDescription.Caption = "Edit Command Table Description"
        Me.l.Items.Add(Me.BtnEditCommandTableDescription)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnEditCommandTableDescription)
        Me.BtnDeleteDatabase.Caption = "Delete Database"
        Me.l.Items.Add(Me.BtnDeleteDatabase)
        Me.RibbonPageGroupTablesAndFields.ItemLinks.Add(Me.BtnDeleteDatabase)
        Me.BtnImportCommandTable.Caption = "Import Command Table"
        Me.l.Items.Add(Me.BtnImportCommandTable)
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.BtnImportCommandTable)
        Me.BtnLoadSelection.Caption = "Load Selection"
        Me.l.Items.Add(Me.BtnLoadSelection)
        Me.RibbonPageGroupConnections.ItemLinks.Add(Me.BtnLoadSelection)
        Me.NavPageASSettings.Name = "NavPageASSettings"
        Me.NavPageASSettings.Caption = "ASSettings"
        Me.NavigationFrameMain.Pages.Add(Me.NavPageASSettings)
        Me.ASScheduler.Name = "ASScheduler"
        Me.ASScheduler.Dock = DockStyle.Fill
        Me.ASScheduler.DataStorage = Me.SchedulerDataStorage1
        Me.NavPaneASSetup.Controls.Add(Me.ASScheduler)
        Me.BtnNewASJob.Caption = "New ASJob"
        Me.l.Items.Add(Me.BtnNewASJob)
        Me.RbnPageGroupSchedulerJobs.ItemLinks.Add(Me.BtnNewASJob)
        Me.RbnPageCalendarOptions.Name = "RbnPageCalendarOptions"
        Me.RbnPageCalendarOptions.Text = "Calendar Options"
        Me.RbnPageCategoryCalendar.Pages.Add(Me.RbnPageCalendarOptions)
        Me.RbnPageGroupSchedulerJobs.Name = "RbnPageGroupSchedulerJobs"
        Me.RbnPageGroupSchedulerJobs.Text = "Scheduler Jobs"
        Me.RbnPageSchedulerJob.Groups.Add(Me.RbnPageGroupSchedulerJobs)
        Me.BtnOpenASJob.Caption = "Open ASJob"
        Me.l.Items.Add(Me.BtnOpenASJob)
        Me.RbnPageGroupSchedulerJobs.ItemLinks.Add(Me.BtnOpenASJob)
        Me.PropertyGridAll.Name = "PropertyGridAll"
        Me.PropertyGridAll.Dock = DockStyle.Fill
        Me.GroupControl4.Controls.Add(Me.PropertyGridAll)
        Me.LstSchedulerViews.Name = "LstSchedulerViews"
        Me.LstSchedulerViews.Dock = DockStyle.Fill
        Me.SplitContainerASViewsExecutions.Panel1.Controls.Add(Me.LstSchedulerViews)
        Me.RbnPageSchedulerJob.Name = "RbnPageSchedulerJob"
        Me.RbnPageSchedulerJob.Text = "Scheduler Job"
        Me.RbnPageCategoryCalendar.Pages.Add(Me.RbnPageSchedulerJob)
        Me.BtnAddView.Caption = "Add View"
        Me.l.Items.Add(Me.BtnAddView)
        Me.RbnPageGroupSchedulerJobs.ItemLinks.Add(Me.BtnAddView)
        Me.RibbonPageGroupSchedulerView.Name = "RibbonPageGroupSchedulerView"
        Me.RibbonPageGroupSchedulerView.Text = "Scheduler View"
        Me.RbnPageSchedulerJob.Groups.Add(Me.RibbonPageGroupSchedulerView)
        Me.LstExecutions.Name = "LstExecutions"
        Me.LstExecutions.Dock = DockStyle.Fill
        Me.SplitContainerASViewsExecutions.Panel2.Controls.Add(Me.LstExecutions)
        Me.RbnPageGroupExecutions.Name = "RbnPageGroupExecutions"
        Me.RbnPageGroupExecutions.Text = "Executions"
        Me.RbnPageSchedulerJob.Groups.Add(Me.RbnPageGroupExecutions)
        Me.BtnAddSchedulerExecutionWizard.Caption = "Add Scheduler Execution Wizard"
        Me.l.Items.Add(Me.BtnAddSchedulerExecutionWizard)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnAddSchedulerExecutionWizard)
        Me.BtnSaveASJob.Caption = "Save ASJob"
        Me.l.Items.Add(Me.BtnSaveASJob)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnSaveASJob)
        Me.SplitContainerASViewsExecutions.Name = "SplitContainerASViewsExecutions"
        Me.SplitContainerASViewsExecutions.Dock = DockStyle.Fill
        Me.GroupControl3.Controls.Add(Me.SplitContainerASViewsExecutions)
        Me.GroupControl3.Name = "GroupControl3"
        Me.GroupControl3.Dock = DockStyle.Left
        Me.GroupControl3.Text = "Group Control3"
        Me.GroupControl4.Name = "GroupControl4"
        Me.GroupControl4.Dock = DockStyle.Fill
        Me.GroupControl4.Text = "Group Control4"
        Me.SplitContainerJobViewExecutionProperties.Panel2.Controls.Add(Me.GroupControl4)
        Me.BtnAddSchedulerExecution.Caption = "Add Scheduler Execution"
        Me.l.Items.Add(Me.BtnAddSchedulerExecution)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnAddSchedulerExecution)
        Me.BtnCopySchedulerExecution.Caption = "Copy Scheduler Execution"
        Me.l.Items.Add(Me.BtnCopySchedulerExecution)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnCopySchedulerExecution)
        Me.BtnRemoveSchedulerExecution.Caption = "Remove Scheduler Execution"
        Me.l.Items.Add(Me.BtnRemoveSchedulerExecution)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnRemoveSchedulerExecution)
        Me.BtnRemoveSchedulerView.Caption = "Remove Scheduler View"
        Me.l.Items.Add(Me.BtnRemoveSchedulerView)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnRemoveSchedulerView)
        Me.NbiGroupVisualize.Caption = "Visualize"
        Me.NavBarControlMain.Groups.Add(Me.NbiGroupVisualize)
        Me.NbiGroupFinishedReports.Caption = "Finished Reports"
        Me.NavBarControlMain.Groups.Add(Me.NbiGroupFinishedReports)
        Me.LblASInfo.Caption = "ASInfo"
        Me.l.Items.Add(Me.LblASInfo)
        Me.RibbonStatusBar.ItemLinks.Add(Me.LblASInfo)
        Me.PopupMenuSchedulerView.Ribbon = Me.l
        Me.PopupMenuSchedulerExecution.Ribbon = Me.l
        Me.BtnInsights.Caption = "Insights"
        Me.l.Items.Add(Me.BtnInsights)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnInsights)
        Me.BtnSchedulerJobHome.Caption = "Scheduler Job Home"
        Me.l.Items.Add(Me.BtnSchedulerJobHome)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.BtnSchedulerJobHome)
        Me.NbiScheduleJob.Caption = "Schedule Job"
        Me.NavBarControlMain.Items.Add(Me.NbiScheduleJob)
        Me.NbiGroupFinishedReports.ItemLinks.Add(Me.NbiScheduleJob)
        Me.SwitchToDayViewItem1.Caption = "Switch To Day View Item1"
        Me.l.Items.Add(Me.SwitchToDayViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToDayViewItem1)
        Me.SwitchToWorkWeekViewItem1.Caption = "Switch To Work Week View Item1"
        Me.l.Items.Add(Me.SwitchToWorkWeekViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToWorkWeekViewItem1)
        Me.SwitchToWeekViewItem1.Caption = "Switch To Week View Item1"
        Me.l.Items.Add(Me.SwitchToWeekViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToWeekViewItem1)
        Me.SwitchToFullWeekViewItem1.Caption = "Switch To Full Week View Item1"
        Me.l.Items.Add(Me.SwitchToFullWeekViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToFullWeekViewItem1)
        Me.SwitchToMonthViewItem1.Caption = "Switch To Month View Item1"
        Me.l.Items.Add(Me.SwitchToMonthViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToMonthViewItem1)
        Me.SwitchToTimelineViewItem1.Caption = "Switch To Timeline View Item1"
        Me.l.Items.Add(Me.SwitchToTimelineViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToTimelineViewItem1)
        Me.SwitchToGanttViewItem1.Caption = "Switch To Gantt View Item1"
        Me.l.Items.Add(Me.SwitchToGanttViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToGanttViewItem1)
        Me.SwitchToAgendaViewItem1.Caption = "Switch To Agenda View Item1"
        Me.l.Items.Add(Me.SwitchToAgendaViewItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchToAgendaViewItem1)
        Me.SwitchTimeScalesItem1.Caption = "Switch Time Scales Item1"
        Me.l.Items.Add(Me.SwitchTimeScalesItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchTimeScalesItem1)
        Me.ChangeScaleWidthItem1.Caption = "Change Scale Width Item1"
        Me.l.Items.Add(Me.ChangeScaleWidthItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.ChangeScaleWidthItem1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemSpinEdit1)
        Me.SwitchTimeScalesCaptionItem1.Caption = "Switch Time Scales Caption Item1"
        Me.l.Items.Add(Me.SwitchTimeScalesCaptionItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchTimeScalesCaptionItem1)
        Me.SwitchCompressWeekendItem1.Caption = "Switch Compress Weekend Item1"
        Me.l.Items.Add(Me.SwitchCompressWeekendItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchCompressWeekendItem1)
        Me.SwitchShowWorkTimeOnlyItem1.Caption = "Switch Show Work Time Only Item1"
        Me.l.Items.Add(Me.SwitchShowWorkTimeOnlyItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchShowWorkTimeOnlyItem1)
        Me.SwitchCellsAutoHeightItem1.Caption = "Switch Cells Auto Height Item1"
        Me.l.Items.Add(Me.SwitchCellsAutoHeightItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.SwitchCellsAutoHeightItem1)
        Me.ChangeSnapToCellsUIItem1.Caption = "Change Snap To Cells UIItem1"
        Me.l.Items.Add(Me.ChangeSnapToCellsUIItem1)
        Me.RbnPageGroupExecutions.ItemLinks.Add(Me.ChangeSnapToCellsUIItem1)
        Me.ActiveViewRibbonPageGroup1.Name = "ActiveViewRibbonPageGroup1"
        Me.ActiveViewRibbonPageGroup1.Text = "Active View1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.ActiveViewRibbonPageGroup1)
        Me.TimeScaleRibbonPageGroup1.Name = "TimeScaleRibbonPageGroup1"
        Me.TimeScaleRibbonPageGroup1.Text = "Time Scale1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.TimeScaleRibbonPageGroup1)
        Me.LayoutRibbonPageGroup1.Name = "LayoutRibbonPageGroup1"
        Me.LayoutRibbonPageGroup1.Text = "Layout1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.LayoutRibbonPageGroup1)
        Me.SplitterASViewsExecutionsParameters.Name = "SplitterASViewsExecutionsParameters"
        Me.SplitterASViewsExecutionsParameters.Dock = DockStyle.Left
        Me.PanelJob.Controls.Add(Me.SplitterASViewsExecutionsParameters)
        Me.PanelJob.Controls.Add(Me.GroupControl3)
        Me.EditAppointmentQueryItem1.Caption = "Edit Appointment Query Item1"
        Me.l.Items.Add(Me.EditAppointmentQueryItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.EditAppointmentQueryItem1)
        Me.EditOccurrenceUICommandItem1.Caption = "Edit Occurrence UICommand Item1"
        Me.l.Items.Add(Me.EditOccurrenceUICommandItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.EditOccurrenceUICommandItem1)
        Me.EditSeriesUICommandItem1.Caption = "Edit Series UICommand Item1"
        Me.l.Items.Add(Me.EditSeriesUICommandItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.EditSeriesUICommandItem1)
        Me.DeleteAppointmentsItem1.Caption = "Delete Appointments Item1"
        Me.l.Items.Add(Me.DeleteAppointmentsItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.DeleteAppointmentsItem1)
        Me.DeleteOccurrenceItem1.Caption = "Delete Occurrence Item1"
        Me.l.Items.Add(Me.DeleteOccurrenceItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.DeleteOccurrenceItem1)
        Me.DeleteSeriesItem1.Caption = "Delete Series Item1"
        Me.l.Items.Add(Me.DeleteSeriesItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.DeleteSeriesItem1)
        Me.SplitAppointmentItem1.Caption = "Split Appointment Item1"
        Me.l.Items.Add(Me.SplitAppointmentItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.SplitAppointmentItem1)
        Me.ChangeAppointmentStatusItem1.Caption = "Change Appointment Status Item1"
        Me.l.Items.Add(Me.ChangeAppointmentStatusItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.ChangeAppointmentStatusItem1)
        Me.ChangeAppointmentLabelItem1.Caption = "Change Appointment Label Item1"
        Me.l.Items.Add(Me.ChangeAppointmentLabelItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.ChangeAppointmentLabelItem1)
        Me.ToggleRecurrenceItem1.Caption = "Toggle Recurrence Item1"
        Me.l.Items.Add(Me.ToggleRecurrenceItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.ToggleRecurrenceItem1)
        Me.ChangeAppointmentReminderItem1.Caption = "Change Appointment Reminder Item1"
        Me.l.Items.Add(Me.ChangeAppointmentReminderItem1)
        Me.LayoutRibbonPageGroup1.ItemLinks.Add(Me.ChangeAppointmentReminderItem1)
        Me.l.RepositoryItems.Add(Me.RepositoryItemDuration1)
        Me.ActionsRibbonPageGroup1.Name = "ActionsRibbonPageGroup1"
        Me.ActionsRibbonPageGroup1.Text = "Actions1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.ActionsRibbonPageGroup1)
        Me.OptionsRibbonPageGroup1.Name = "OptionsRibbonPageGroup1"
        Me.OptionsRibbonPageGroup1.Text = "Options1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.OptionsRibbonPageGroup1)
        Me.NewAppointmentItem1.Caption = "New Appointment Item1"
        Me.l.Items.Add(Me.NewAppointmentItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.NewAppointmentItem1)
        Me.NewRecurringAppointmentItem1.Caption = "New Recurring Appointment Item1"
        Me.l.Items.Add(Me.NewRecurringAppointmentItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.NewRecurringAppointmentItem1)
        Me.NavigateViewBackwardItem1.Caption = "Navigate View Backward Item1"
        Me.l.Items.Add(Me.NavigateViewBackwardItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.NavigateViewBackwardItem1)
        Me.NavigateViewForwardItem1.Caption = "Navigate View Forward Item1"
        Me.l.Items.Add(Me.NavigateViewForwardItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.NavigateViewForwardItem1)
        Me.GotoTodayItem1.Caption = "Goto Today Item1"
        Me.l.Items.Add(Me.GotoTodayItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.GotoTodayItem1)
        Me.ViewZoomInItem1.Caption = "View Zoom In Item1"
        Me.l.Items.Add(Me.ViewZoomInItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.ViewZoomInItem1)
        Me.ViewZoomOutItem1.Caption = "View Zoom Out Item1"
        Me.l.Items.Add(Me.ViewZoomOutItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.ViewZoomOutItem1)
        Me.GroupByNoneItem1.Caption = "Group By None Item1"
        Me.l.Items.Add(Me.GroupByNoneItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.GroupByNoneItem1)
        Me.GroupByDateItem1.Caption = "Group By Date Item1"
        Me.l.Items.Add(Me.GroupByDateItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.GroupByDateItem1)
        Me.GroupByResourceItem1.Caption = "Group By Resource Item1"
        Me.l.Items.Add(Me.GroupByResourceItem1)
        Me.OptionsRibbonPageGroup1.ItemLinks.Add(Me.GroupByResourceItem1)
        Me.AppointmentRibbonPageGroup1.Name = "AppointmentRibbonPageGroup1"
        Me.AppointmentRibbonPageGroup1.Text = "Appointment1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.AppointmentRibbonPageGroup1)
        Me.NavigatorRibbonPageGroup1.Name = "NavigatorRibbonPageGroup1"
        Me.NavigatorRibbonPageGroup1.Text = "Navigator1"
        Me.RbnPageCalendarOptions.Groups.Add(Me.NavigatorRibbonPageGroup1)
        Me.SchedulerBarController1.BarItems.AddRange(New DevExpress.XtraBars.BarItem() {Me.SwitchToDayViewItem1, Me.SwitchToWorkWeekViewItem1, Me.SwitchToWeekViewItem1, Me.SwitchToFullWeekViewItem1, Me.SwitchToMonthViewItem1, Me.SwitchToTimelineViewItem1, Me.SwitchToGanttViewItem1, Me.SwitchToAgendaViewItem1, Me.SwitchTimeScalesItem1, Me.ChangeScaleWidthItem1, Me.SwitchTimeScalesCaptionItem1, Me.SwitchCompressWeekendItem1,
            Me.SwitchShowWorkTimeOnlyItem1, Me.SwitchCellsAutoHeightItem1, Me.ChangeSnapToCellsUIItem1, Me.EditAppointmentQueryItem1, Me.EditOccurrenceUICommandItem1, Me.EditSeriesUICommandItem1, Me.DeleteAppointmentsItem1, Me.DeleteOccurrenceItem1, Me.DeleteSeriesItem1, Me.SplitAppointmentItem1, Me.ChangeAppointmentStatusItem1, Me.ChangeAppointmentLabelItem1,
            Me.ToggleRecurrenceItem1, Me.ChangeAppointmentReminderItem1, Me.NewAppointmentItem1, Me.NewRecurringAppointmentItem1, Me.NavigateViewBackwardItem1, Me.NavigateViewForwardItem1, Me.GotoTodayItem1, Me.ViewZoomInItem1, Me.ViewZoomOutItem1, Me.GroupByNoneItem1, Me.GroupByDateItem1, Me.GroupByResourceItem1})
        Me.SchedulerBarController1.Control = Me.ASScheduler
        Me.dvgReportResults.Name = "dvgReportResults"
        Me.dvgReportResults.Dock = DockStyle.Fill
        Me.NavPageDetails.Controls.Add(Me.dvgReportResults)
        Me.GridView1.Name = "GridView1"
        Me.dvgReportResults.MainView = Me.GridView1
        Me.dvgReportResults.ViewCollection.Add(Me.GridView1)
        Me.dvgReportResults.ViewCollection.Add(Me.CardView1)
        Me.BarButtonItem3.Caption = "Button Item3"
        Me.l.Items.Add(Me.BarButtonItem3)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BarButtonItem3)
        Me.BtnEditExecutionWizard.Caption = "Edit Execution Wizard"
        Me.l.Items.Add(Me.BtnEditExecutionWizard)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnEditExecutionWizard)
        Me.BtnSaveAsASJob.Caption = "Save As ASJob"
        Me.l.Items.Add(Me.BtnSaveAsASJob)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnSaveAsASJob)
        Me.BtnBulkExecutionCreation.Caption = "Bulk Execution Creation"
        Me.l.Items.Add(Me.BtnBulkExecutionCreation)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnBulkExecutionCreation)
        Me.BtnAddLegacyJobs.Caption = "Add Legacy Jobs"
        Me.l.Items.Add(Me.BtnAddLegacyJobs)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAddLegacyJobs)
        Me.BtnInstallASService.Caption = "Install ASService"
        Me.l.Items.Add(Me.BtnInstallASService)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnInstallASService)
        Me.BtnUninstallASService.Caption = "Uninstall ASService"
        Me.l.Items.Add(Me.BtnUninstallASService)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnUninstallASService)
        Me.RbnPageASService.Name = "RbnPageASService"
        Me.RbnPageASService.Text = "ASService"
        Me.l.Pages.Add(Me.RbnPageASService)
        Me.BtnAtXMonthsAgoEndDate.Caption = "At XMonths Ago End Date"
        Me.l.Items.Add(Me.BtnAtXMonthsAgoEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXMonthsAgoEndDate)
        Me.BtnAtXMonthsOutStartDate.Caption = "At XMonths Out Start Date"
        Me.l.Items.Add(Me.BtnAtXMonthsOutStartDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXMonthsOutStartDate)
        Me.BtnAtXMonthsOutEndDate.Caption = "At XMonths Out End Date"
        Me.l.Items.Add(Me.BtnAtXMonthsOutEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXMonthsOutEndDate)
        Me.BtnAtXWeeksAgoStartDate.Caption = "At XWeeks Ago Start Date"
        Me.l.Items.Add(Me.BtnAtXWeeksAgoStartDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXWeeksAgoStartDate)
        Me.BtnAtXWeeksAgoEndDate.Caption = "At XWeeks Ago End Date"
        Me.l.Items.Add(Me.BtnAtXWeeksAgoEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXWeeksAgoEndDate)
        Me.BtnAtXWeeksOutStartDate.Caption = "At XWeeks Out Start Date"
        Me.l.Items.Add(Me.BtnAtXWeeksOutStartDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXWeeksOutStartDate)
        Me.BtnAtXWeeksOutEndDate.Caption = "At XWeeks Out End Date"
        Me.l.Items.Add(Me.BtnAtXWeeksOutEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXWeeksOutEndDate)
        Me.PopupMenu2.Ribbon = Me.l
        Me.PopupMenu3.Ribbon = Me.l
        Me.PopupMenu4.Ribbon = Me.l
        Me.PopupMenu5.Ribbon = Me.l
        Me.BtnAtXYearsAgoStartDate.Caption = "At XYears Ago Start Date"
        Me.l.Items.Add(Me.BtnAtXYearsAgoStartDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXYearsAgoStartDate)
        Me.BtnAtXYearsAgoEndDate.Caption = "At XYears Ago End Date"
        Me.l.Items.Add(Me.BtnAtXYearsAgoEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXYearsAgoEndDate)
        Me.PopupMenu6.Ribbon = Me.l
        Me.BtnAtYearsOutStartDate.Caption = "At Years Out Start Date"
        Me.l.Items.Add(Me.BtnAtYearsOutStartDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtYearsOutStartDate)
        Me.BtnAtXYearsOutEndDate.Caption = "At XYears Out End Date"
        Me.l.Items.Add(Me.BtnAtXYearsOutEndDate)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnAtXYearsOutEndDate)
        Me.PopupMenu7.Ribbon = Me.l
        Me.BtnImportCalendarFile1.Caption = "Import Calendar File1"
        Me.l.Items.Add(Me.BtnImportCalendarFile1)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnImportCalendarFile1)
        Me.NavBarItemSchedulerSQL.Text = "Scheduler SQL"
        Me.NavBarProfiles.Items.Add(Me.NavBarItemSchedulerSQL)
        Me.NavPageSchedulerConnection.Name = "NavPageSchedulerConnection"
        Me.NavPageSchedulerConnection.Caption = "Scheduler Connection"
        Me.NavFrameProfiles.Pages.Add(Me.NavPageSchedulerConnection)
        Me.GroupControl6.Name = "GroupControl6"
        Me.GroupControl6.Dock = DockStyle.Fill
        Me.GroupControl6.Text = "Group Control6"
        Me.NavPageSchedulerConnection.Controls.Add(Me.GroupControl6)
        Me.txtServerSQLScheduler.Name = "txtServerSQLScheduler"
        Me.txtServerSQLScheduler.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.txtServerSQLScheduler)
        Me.ChkSSLTLSScheduler.Name = "ChkSSLTLSScheduler"
        Me.ChkSSLTLSScheduler.Dock = DockStyle.Top
        Me.ChkSSLTLSScheduler.Text = "SSLTLSScheduler"
        Me.GroupControl6.Controls.Add(Me.ChkSSLTLSScheduler)
        Me.LabelControl63.Name = "LabelControl63"
        Me.LabelControl63.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl63)
        Me.btnTestConnectionSQLScheduler.Name = "btnTestConnectionSQLScheduler"
        Me.btnTestConnectionSQLScheduler.Dock = DockStyle.Top
        Me.btnTestConnectionSQLScheduler.Text = "Test Connection SQLScheduler"
        Me.GroupControl6.Controls.Add(Me.btnTestConnectionSQLScheduler)
        Me.chkTrustedScheduler.Name = "chkTrustedScheduler"
        Me.chkTrustedScheduler.Dock = DockStyle.Top
        Me.chkTrustedScheduler.Text = "Trusted Scheduler"
        Me.GroupControl6.Controls.Add(Me.chkTrustedScheduler)
        Me.txtPasswordSQLScheduler.Name = "txtPasswordSQLScheduler"
        Me.txtPasswordSQLScheduler.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.txtPasswordSQLScheduler)
        Me.LabelControl53.Name = "LabelControl53"
        Me.LabelControl53.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl53)
        Me.txtPortSQLScheduler.Name = "txtPortSQLScheduler"
        Me.txtPortSQLScheduler.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.txtPortSQLScheduler)
        Me.LabelControl54.Name = "LabelControl54"
        Me.LabelControl54.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl54)
        Me.LabelControl58.Name = "LabelControl58"
        Me.LabelControl58.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl58)
        Me.txtUsernameSQLScheduler.Name = "txtUsernameSQLScheduler"
        Me.txtUsernameSQLScheduler.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.txtUsernameSQLScheduler)
        Me.LabelControl56.Name = "LabelControl56"
        Me.LabelControl56.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl56)
        Me.LabelControl55.Name = "LabelControl55"
        Me.LabelControl55.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LabelControl55)
        Me.txtDatabaseSQLScheduler.Name = "txtDatabaseSQLScheduler"
        Me.txtDatabaseSQLScheduler.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.txtDatabaseSQLScheduler)
        Me.BtnImportCalendar.Caption = "Import Calendar"
        Me.l.Items.Add(Me.BtnImportCalendar)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnImportCalendar)
        Me.BtnClearAllAppointments.Caption = "Clear All Appointments"
        Me.l.Items.Add(Me.BtnClearAllAppointments)
        Me.NavigatorRibbonPageGroup1.ItemLinks.Add(Me.BtnClearAllAppointments)
        Me.RbnPageSchedulerTasks.Name = "RbnPageSchedulerTasks"
        Me.RbnPageSchedulerTasks.Text = "Scheduler Tasks"
        Me.l.Pages.Add(Me.RbnPageSchedulerTasks)
        Me.RibbonPageGroup3.Name = "RibbonPageGroup3"
        Me.RibbonPageGroup3.Text = "3"
        Me.RbnPageSchedulerTasks.Groups.Add(Me.RibbonPageGroup3)
        Me.ChkEmbeddedCTs.Caption = "Embedded CTs"
        Me.l.Items.Add(Me.ChkEmbeddedCTs)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.ChkEmbeddedCTs)
        Me.BtnDeleteFR.Caption = "Delete FR"
        Me.l.Items.Add(Me.BtnDeleteFR)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnDeleteFR)
        Me.BtnDeleteVisualize.Caption = "Delete Visualize"
        Me.l.Items.Add(Me.BtnDeleteVisualize)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnDeleteVisualize)
        Me.ChkRedactQuery.Caption = "Redact Query"
        Me.l.Items.Add(Me.ChkRedactQuery)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.ChkRedactQuery)
        Me.BarSubDefinedFields.Caption = "Sub Defined Fields"
        Me.l.Items.Add(Me.BarSubDefinedFields)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BarSubDefinedFields)
        Me.ChkTransposeDetail.Caption = "Transpose Detail"
        Me.l.Items.Add(Me.ChkTransposeDetail)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.ChkTransposeDetail)
        Me.ChkTransposeSummary.Caption = "Transpose Summary"
        Me.l.Items.Add(Me.ChkTransposeSummary)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.ChkTransposeSummary)
        Me.l.RepositoryItems.Add(Me.RepositoryItemCheckEdit2)
        Me.CmbTransposedSummary.Name = "CmbTransposedSummary"
        Me.CmbTransposedSummary.Properties.Items.AddRange(New Object() {"Summary", "Summary_Transposed"})
        Me.CmbTransposedSummary.Dock = DockStyle.Top
        Me.NavPageSummary.Controls.Add(Me.CmbTransposedSummary)
        Me.CmbTransposedDetails.Name = "CmbTransposedDetails"
        Me.CmbTransposedDetails.Properties.Items.AddRange(New Object() {"Details", "Details_Transposed"})
        Me.CmbTransposedDetails.Dock = DockStyle.Top
        Me.DTPLogEndDate.Name = "DTPLogEndDate"
        Me.DTPLogEndDate.Dock = DockStyle.Top
        Me.PanelControl7.Controls.Add(Me.DTPLogEndDate)
        Me.DTPLogStartDate.Name = "DTPLogStartDate"
        Me.DTPLogStartDate.Dock = DockStyle.Top
        Me.PanelControl7.Controls.Add(Me.DTPLogStartDate)
        Me.LblLogsTo.Name = "LblLogsTo"
        Me.LblLogsTo.Dock = DockStyle.Top
        Me.GroupControl6.Controls.Add(Me.LblLogsTo)
        Me.CmbMultiQuery.Name = "CmbMultiQuery"
        Me.CmbMultiQuery.Dock = DockStyle.Top
        Me.BtnEditMultiQuerySplitter.Caption = "Edit Multi Query Splitter"
        Me.l.Items.Add(Me.BtnEditMultiQuerySplitter)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnEditMultiQuerySplitter)
        Me.MainMenuSubGroupingSorting.Caption = "Main Menu Sub Grouping Sorting"
        Me.l.Items.Add(Me.MainMenuSubGroupingSorting)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSubGroupingSorting)
        Me.MainMenuSubQuery.Caption = "Main Menu Sub Query"
        Me.l.Items.Add(Me.MainMenuSubQuery)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSubQuery)
        Me.MainMenuSubEmbed.Caption = "Main Menu Sub Embed"
        Me.l.Items.Add(Me.MainMenuSubEmbed)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSubEmbed)
        Me.MainMenuSubPostQuery.Caption = "Main Menu Sub Post Query"
        Me.l.Items.Add(Me.MainMenuSubPostQuery)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSubPostQuery)
        Me.MainMenuSubDelete.Caption = "Main Menu Sub Delete"
        Me.l.Items.Add(Me.MainMenuSubDelete)
        Me.MainMenu.ItemLinks.Add(Me.MainMenuSubDelete)
        Me.SkinPaletteRibbonGalleryBarItem1.Caption = "Skin Palette Ribbon Gallery Bar Item1"
        Me.l.Items.Add(Me.SkinPaletteRibbonGalleryBarItem1)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.SkinPaletteRibbonGalleryBarItem1)
        Me.BtnEditMultiQueryNameSplitter.Caption = "Edit Multi Query Name Splitter"
        Me.l.Items.Add(Me.BtnEditMultiQueryNameSplitter)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnEditMultiQueryNameSplitter)
        Me.TabControlParameters.Name = "TabControlParameters"
        Me.TabControlParameters.Dock = DockStyle.Fill
        Me.SplitContainterParameters.Panel1.Controls.Add(Me.TabControlParameters)
        Me.TabPageParameters.Name = "TabPageParameters"
        Me.TabPageParameters.Text = "Tab Page Parameters"
        Me.TabControlParameters.TabPages.Add(Me.TabPageParameters)
        Me.TabPageVariableFilters.Name = "TabPageVariableFilters"
        Me.TabPageVariableFilters.Text = "Tab Page Variable Filters"
        Me.TabControlParameters.TabPages.Add(Me.TabPageVariableFilters)
        Me.NbiBridgitAI.Caption = "Bridgit AI"
        Me.NavBarControlMain.Items.Add(Me.NbiBridgitAI)
        Me.NbiGroupFinishedReports.ItemLinks.Add(Me.NbiBridgitAI)
        Me.BtnAskBridgitAI_Logs.Caption = "Ask Bridgit AI Logs"
        Me.l.Items.Add(Me.BtnAskBridgitAI_Logs)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnAskBridgitAI_Logs)
        Me.PMLogs.Ribbon = Me.l
        Me.PMLogs.ItemLinks.Add(Me.BtnAskBridgitAI_Logs)
        Me.BtnAskBridgit_Detail_Summary.Caption = "Ask Bridgit Detail Summary"
        Me.l.Items.Add(Me.BtnAskBridgit_Detail_Summary)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnAskBridgit_Detail_Summary)
        Me.BtnAskBridgit_Summary.Caption = "Ask Bridgit Summary"
        Me.l.Items.Add(Me.BtnAskBridgit_Summary)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnAskBridgit_Summary)
        Me.BtnAskBridgitAI_LogsService.Caption = "Ask Bridgit AI Logs Service"
        Me.l.Items.Add(Me.BtnAskBridgitAI_LogsService)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnAskBridgitAI_LogsService)
        Me.PMServiceLogs.Ribbon = Me.l
        Me.PMServiceLogs.ItemLinks.Add(Me.BtnAskBridgitAI_LogsService)
        Me.BtnDeleteExpression.Caption = "Delete Expression"
        Me.l.Items.Add(Me.BtnDeleteExpression)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnDeleteExpression)
        Me.PMExpressions.Ribbon = Me.l
        Me.PMExpressions.ItemLinks.Add(Me.BtnDeleteExpression)
        Me.PropertyGridLink.Name = "PropertyGridLink"
        Me.PropertyGridLink.Dock = DockStyle.Bottom
        Me.SplitContainerControl12.Panel2.Controls.Add(Me.PropertyGridLink)
        Me.BtnDeleteDBF.Caption = "Delete DBF"
        Me.l.Items.Add(Me.BtnDeleteDBF)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BtnDeleteDBF)
        Me.PMDBFs.Ribbon = Me.l
        Me.PMDBFs.ItemLinks.Add(Me.BtnDeleteDBF)
        Me.ChkDataWarehouseDetails.Caption = "Data Warehouse Details"
        Me.l.Items.Add(Me.ChkDataWarehouseDetails)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.ChkDataWarehouseDetails)
        Me.RbnPageGroupDataWarehouse.Name = "RbnPageGroupDataWarehouse"
        Me.RbnPageGroupDataWarehouse.Text = "Data Warehouse"
        Me.DatabaseRibbonPage.Groups.Add(Me.RbnPageGroupDataWarehouse)
        Me.ChkDatawarehouseSummary.Caption = "Datawarehouse Summary"
        Me.l.Items.Add(Me.ChkDatawarehouseSummary)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.ChkDatawarehouseSummary)
        Me.ChkDataWarehouseAppendDetails.Caption = "Data Warehouse Append Details"
        Me.l.Items.Add(Me.ChkDataWarehouseAppendDetails)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.ChkDataWarehouseAppendDetails)
        Me.ChkDatawarehouseAppendSummary.Caption = "Datawarehouse Append Summary"
        Me.l.Items.Add(Me.ChkDatawarehouseAppendSummary)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.ChkDatawarehouseAppendSummary)
        Me.EditItemDataWarehouseDetailsConnection.Caption = "Edit Item Data Warehouse Details Connection"
        Me.EditItemDataWarehouseDetailsConnection.Edit = Me.CmbDatawarehouseDetailsConnection
        Me.l.Items.Add(Me.EditItemDataWarehouseDetailsConnection)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.EditItemDataWarehouseDetailsConnection)
        Me.l.RepositoryItems.Add(Me.CmbDatawarehouseDetailsConnection)
        Me.EditItemDatawarehouseDetailsTable.Caption = "Edit Item Datawarehouse Details Table"
        Me.EditItemDatawarehouseDetailsTable.Edit = Me.TxtDatawarehouseDetailsTable
        Me.l.Items.Add(Me.EditItemDatawarehouseDetailsTable)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.EditItemDatawarehouseDetailsTable)
        Me.BtnSendToPivotTab.Name = "BtnSendToPivotTab"
        Me.BtnSendToPivotTab.Dock = DockStyle.Top
        Me.BtnSendToPivotTab.Text = "Send To Pivot Tab"
        Me.TabPageVariableFilters.Controls.Add(Me.BtnSendToPivotTab)
        Me.PivotCubePreview.Name = "PivotCubePreview"
        Me.PivotCubePreview.Dock = DockStyle.Fill
        Me.TabPageVariableFilters.Controls.Add(Me.PivotCubePreview)
        Me.TLMeasures.Name = "TLMeasures"
        Me.TLMeasures.Dock = DockStyle.Fill
        Me.TabPageVariableFilters.Controls.Add(Me.TLMeasures)
        Me.TLColumnGroups.Name = "TLColumnGroups"
        Me.TLColumnGroups.Dock = DockStyle.Fill
        Me.TabPageVariableFilters.Controls.Add(Me.TLColumnGroups)
        Me.TLRowGroups.Name = "TLRowGroups"
        Me.TLRowGroups.Dock = DockStyle.Fill
        Me.TabPageVariableFilters.Controls.Add(Me.TLRowGroups)
        Me.TLCubeFilter.Name = "TLCubeFilter"
        Me.TLCubeFilter.Dock = DockStyle.Fill
        Me.TabPageVariableFilters.Controls.Add(Me.TLCubeFilter)
        Me.BtnAppend.Caption = "Append"
        Me.l.Items.Add(Me.BtnAppend)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.BtnAppend)
        Me.TxtLogDays.Name = "TxtLogDays"
        Me.TxtLogDays.Dock = DockStyle.Top
        Me.TabPageVariableFilters.Controls.Add(Me.TxtLogDays)
        Me.LblDays.Name = "LblDays"
        Me.LblDays.Dock = DockStyle.Top
        Me.TabPageVariableFilters.Controls.Add(Me.LblDays)
        Me.SplitContainerDeepSee.Name = "SplitContainerDeepSee"
        Me.SplitContainerDeepSee.Dock = DockStyle.Fill
        Me.NavPageSchedulerConnection.Controls.Add(Me.SplitContainerDeepSee)
        Me.TLMDXFields.Name = "TLMDXFields"
        Me.TLMDXFields.Dock = DockStyle.Fill
        Me.SplitContainerDeepSee.Panel1.Controls.Add(Me.TLMDXFields)
        Me.ChkEnableSlideShow.Caption = "Enable Slide Show"
        Me.l.Items.Add(Me.ChkEnableSlideShow)
        Me.RbnPageGroupVisualizeSettings.ItemLinks.Add(Me.ChkEnableSlideShow)
        Me.ChkRestoreBetweenSlides.Caption = "Restore Between Slides"
        Me.l.Items.Add(Me.ChkRestoreBetweenSlides)
        Me.RbnPageGroupVisualizeSettings.ItemLinks.Add(Me.ChkRestoreBetweenSlides)
        Me.SplitContainerColumnsAndRows.Name = "SplitContainerColumnsAndRows"
        Me.SplitContainerColumnsAndRows.Dock = DockStyle.Fill
        Me.NavPageSchedulerConnection.Controls.Add(Me.SplitContainerColumnsAndRows)
        Me.SplitContainerMeasuresAndFilters.Name = "SplitContainerMeasuresAndFilters"
        Me.SplitContainerMeasuresAndFilters.Dock = DockStyle.Fill
        Me.NavPageSchedulerConnection.Controls.Add(Me.SplitContainerMeasuresAndFilters)

        ' The controls that VDMMain.Controls.vb declares. The code names the main ribbon RibbonControl as well as l.
        Me.RibbonControl = Me.l
        Me.TxtNotes = New DevExpress.XtraRichEdit.RichEditControl()
        Me.TxtNotes.Name = "TxtNotes"
        Me.TxtNotes.Dock = DockStyle.Fill
        Me.NavPageNotes.Controls.Add(Me.TxtNotes)
        Me.TxtSlideShowInterval = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.l.RepositoryItems.Add(Me.TxtSlideShowInterval)
        Me.BarItemSlideshowInterval = New DevExpress.XtraBars.BarEditItem()
        Me.BarItemSlideshowInterval.Caption = "Slide Show Interval"
        Me.BarItemSlideshowInterval.Edit = Me.TxtSlideShowInterval
        Me.l.Items.Add(Me.BarItemSlideshowInterval)
        Me.RbnPageGroupVisualizeSettings.ItemLinks.Add(Me.BarItemSlideshowInterval)
        Me.BtnExpandAllMDX = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnExpandAllMDX.Caption = "Expand All"
        Me.l.Items.Add(Me.BtnExpandAllMDX)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.BtnExpandAllMDX)
        Me.BtnCollapseAllMDX = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnCollapseAllMDX.Caption = "Collapse All"
        Me.l.Items.Add(Me.BtnCollapseAllMDX)
        Me.RbnPageGroupDataWarehouse.ItemLinks.Add(Me.BtnCollapseAllMDX)
        ' The remove buttons of the measure, column-group and row-group lists.
        Me.BtnRemoveMeasure = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.BtnRemoveColumnGroup = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.BtnRemoveRowGroup = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.bsSummary = New System.Windows.Forms.BindingSource(Me.components)

        Me.NavBarControlMain.Dock = DockStyle.Left
        Me.NavBarControlMain.Width = 200
        Me.NavBarMain.Dock = DockStyle.Bottom
        Me.RibbonStatusBar.Dock = DockStyle.Bottom
        Me.NavigationFrameMain.Dock = DockStyle.Fill
        Me.NavigationFrameMain.SelectedPage = Me.NavPageDetails
        ' The details page's drop-downs join it once it is selected: one added before gets under Mono a native window of its own, which stays off the page once hidden.
        Me.NavPageDetails.Controls.Add(Me.CmbTransposedDetails)
        Me.NavPageDetails.Controls.Add(Me.CmbMultiQuery)
        Me.NavPageDetails.Controls.Add(Me.CmbVoVViews)
        Me.l.EndInit()
        Me.PanelControl9.Controls.Add(Me.NavigationFrameMain)
        Me.NavigationFrameMain.BringToFront()
        Me.Controls.Add(Me.PanelControl2)
        Me.Controls.Add(Me.NavBarControlMain)
        Me.Controls.Add(Me.NavBarMain)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Controls.Add(Me.l)
        Me.Ribbon = Me.l
        Me.StatusBar = Me.RibbonStatusBar
        Me.Name = "VDMMain"
        Me.Text = "VDM"
        Me.ClientSize = New Size(1280, 800)
    End Sub

End Class
