Namespace PELLANIA
Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents CommandBarItem55 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem56 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem57 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem58 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem59 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem60 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem61 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarCheckItem1 As DevExpress.XtraReports.UserDesigner.CommandBarCheckItem
    Friend WithEvents CommandBarCheckItem2 As DevExpress.XtraReports.UserDesigner.CommandBarCheckItem
    Friend WithEvents CommandBarItem62 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem63 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem64 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem65 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandColorBarItem4 As DevExpress.XtraReports.UserDesigner.CommandColorBarItem
    Friend WithEvents CommandBarItem66 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem67 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem68 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem69 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem70 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem71 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem72 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem73 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem74 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandGalleryBarItem1 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandGalleryBarItem2 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandGalleryBarItem3 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandGalleryBarItem4 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandGalleryBarItem5 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandGalleryBarItem6 As DevExpress.XtraReports.UserDesigner.CommandGalleryBarItem
    Friend WithEvents CommandBarEditItem1 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents CommandBarEditItem2 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemSpinEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents CommandBarEditItem3 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemSpinEdit3 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents CommandBarEditItem4 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemSpinEdit4 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents CommandBarEditItem5 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemImageComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents CommandBarEditItem6 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemLookUpEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit
    Friend WithEvents CommandBarEditItem7 As DevExpress.XtraReports.UserDesigner.CommandBarEditItem
    Friend WithEvents RepositoryItemComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents CommandBarItem75 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem76 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem77 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem78 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem79 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem80 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem81 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem82 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem83 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem84 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem85 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem86 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem87 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem88 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem89 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem90 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem91 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem92 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem93 As DevExpress.XtraReports.UserDesigner.CommandBarItem
End Class
End Namespace
