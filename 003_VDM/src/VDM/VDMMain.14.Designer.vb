Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents BtnNewConnection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DatabaseRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroupConnections As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnLoadAllConnections As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSnapshot As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupDataWarehouse As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnDisconnect As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddFavorite As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRemoveFromFavorites As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarEditItem1 As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RepositoryItemTextEdit6 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents BtnFindTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowAllTables As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnExpandAllTables As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCollapseAllTables As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnViewSchema As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMDatabase As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PMTable As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnConnect As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnShowFavoriteDBTables As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupTablesAndFields As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LabelControl85 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl84 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl82 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl81 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl67 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoNextCheck As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoRegisterDAte As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoAgency As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoSite As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoType As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoWorkstation As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoDomain As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblAppInfoUser As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl89 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl88 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl83 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl87 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl86 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SaveFileDialogChart As System.Windows.Forms.SaveFileDialog
    Friend WithEvents sfdVoV As System.Windows.Forms.SaveFileDialog
    Friend WithEvents sfdProfile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SaveFileDialog2 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents sfdMasterJob As System.Windows.Forms.SaveFileDialog
    Friend WithEvents sfdAutoScheduler As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialogVoV As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OfdQuaneVoOptions As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ofdExportImage As System.Windows.Forms.OpenFileDialog
End Class
End Namespace
