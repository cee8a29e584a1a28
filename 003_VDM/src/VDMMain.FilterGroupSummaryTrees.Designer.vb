Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraTreeList

Partial Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents ColFilterValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ColFilterAndOr As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colAddFilter As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents btnAddFilter As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents txtFilterValue As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents cmbAndOr As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents btnValueText As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents PopupMenuReservedWordsDates As DevExpress.XtraBars.PopupMenu
    Friend WithEvents cmbOperators As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents AddDeleteFilterImageList As DevExpress.Utils.ImageCollection
    Friend WithEvents cmbFilterFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents BarSubReservedWords As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubDates As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubEnvironment As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubFields As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnAddList As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TLFilterMenu As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BarSubParameters As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PanelControl4 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelExpressionFilter As DevExpress.XtraEditors.PanelControl
    Friend WithEvents SplitterControl1 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents PanelControl15 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents SplitterControl2 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents PanelControl5 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents btnAddmasterDeskList As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TLGrouping As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ColGroup As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ColAddRemoveGroup As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents btnAddRemoveGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents RepositoryItemImageComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents colOption As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents cmbGroupOption As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents cmbGroup As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents TLSummary As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ColSummaryField As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents CmbSummaryField As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents ColFunction As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents CmbFunction As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents ColAddRemoveSummary As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents BtnAddRemoveSummary As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents SplitterControl3 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents PanelControl16 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelControl3 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents SplitterControl4 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents TLSorting As DevExpress.XtraTreeList.TreeList
    Friend WithEvents colSortField As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents cmbSortFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
End Class
