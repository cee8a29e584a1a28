Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ofdProfile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialogMasterJob As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ofdFormula As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialog2 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialogAS As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialogVDMView As System.Windows.Forms.OpenFileDialog

    Friend WithEvents colEnabled As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents chkFilterEnabled As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents lblConnected As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents lblConnecting As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents lblDisconnected As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents NavBarItemLogs As DevExpress.XtraBars.Navigation.NavigationBarItem
    Friend WithEvents NavPageLogs As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents GridSessionLogs As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView7 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView4 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents TabLogs As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPage2 As DevExpress.XtraTab.XtraTabPage

    Friend WithEvents BtnEditConnection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditExistingConnection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ColMDSOnly As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ChkMDSOnly As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents AdornerManager As DevExpress.Utils.VisualEffects.AdornerUIManager
    Friend WithEvents BadgeSQLError As DevExpress.Utils.VisualEffects.Badge
    Friend WithEvents BadgeMinorErrors As DevExpress.Utils.VisualEffects.Badge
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
    Friend WithEvents LblStatus As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnReactivate As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnDeactivateLicense As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl90 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnConvertLicense As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnViewLicenses As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents OfdImportFile As OpenFileDialog
    Friend WithEvents RbnPageQueryOptions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RbnGroupExpressions As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RbnPageGroupPostQuery As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BrlcDatabaseFunctions As DevExpress.XtraBars.BarLinkContainerItem
End Class
End Namespace
