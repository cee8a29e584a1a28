Imports DevExpress.XtraEditors
Imports DevExpress.Utils.VisualEffects
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ColMDSOnly As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ChkMDSOnly As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents AdornerManager As DevExpress.Utils.VisualEffects.AdornerUIManager
    Friend WithEvents BadgeSQLError As Badge
    Friend WithEvents BadgeMinorErrors As Badge
    Friend WithEvents BtnChangeViewConnections As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnLoadAllTables As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TmrUsage As System.Windows.Forms.Timer
    Friend WithEvents ChkAutoRefreshVisualize As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BarItemRefreshInterval As DevExpress.XtraBars.BarEditItem
    Friend WithEvents TxtRefreshInterval As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents BarStaticItem2 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents VisualizeCategory As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents RbnPageVisualize As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupVisualizeSettings As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LblStatus As LabelControl
    Friend WithEvents BtnReactivate As SimpleButton
    Friend WithEvents BtnDeactivateLicense As SimpleButton
    Friend WithEvents LabelControl90 As LabelControl
    Friend WithEvents BtnConvertLicense As SimpleButton
    Friend WithEvents BtnViewLicenses As SimpleButton
    Friend WithEvents OfdImportFile As OpenFileDialog
    Friend WithEvents RbnPageQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RbnGroupExpressions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RbnPageGroupPostQuery As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BrlcDatabaseFunctions As DevExpress.XtraBars.BarLinkContainerItem
    Friend WithEvents ChkNativeSQL As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkUseTableAlias As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BtnRefreshLogs As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblNETVersion As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnOpenViewLocation As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LblMDSView As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents BtnInspectView As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCommunity As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCommunity As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupSpecialInfo As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnNews As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BadgePromoteCommunity As DevExpress.Utils.VisualEffects.Badge
    Friend WithEvents OfdAddTableFromView As OpenFileDialog
    Friend WithEvents BtnAddDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRefreshDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMDatabaseFiles As DevExpress.XtraBars.PopupMenu
End Class
