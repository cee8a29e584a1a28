' Declares the controls of a ribbon form as Friend WithEvents fields. These include in-place
' editors and popup menus for building filters, three tree lists for grouping, summaries and
' sorting, each with its own columns and editors, and the panels and splitters that lay them out.
' Because the fields are WithEvents, assigning a new object to one moves any handlers declared
' with Handles onto it, and assigning Nothing detaches them.
Namespace VDM
Partial Public Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Repository items hold editor settings rather than being controls themselves, so a tree list
    ''' column that uses one builds its in-place editor from these settings when a cell is edited.
    ''' </summary>
    Friend WithEvents txtFilterValue As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents cmbAndOr As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents btnValueText As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    ''' <summary>
    ''' A popup menu appears only when code shows it, and it lists links to bar items such as the
    ''' sub-items below.
    ''' </summary>
    Friend WithEvents PopupMenuReservedWordsDates As DevExpress.XtraBars.PopupMenu
    ''' <summary>
    ''' Image combo boxes store entries that pair a value with a description and an image index, so
    ''' any images they show come from an image collection like the one declared next.
    ''' </summary>
    Friend WithEvents cmbOperators As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents AddDeleteFilterImageList As DevExpress.Utils.ImageCollection
    Friend WithEvents cmbFilterFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    ''' <summary>
    ''' Each bar sub-item opens a nested submenu of its own item links when hovered or clicked.
    ''' </summary>
    Friend WithEvents BarSubReservedWords As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubDates As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubEnvironment As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubFields As DevExpress.XtraBars.BarSubItem
    Friend WithEvents btnAddList As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TLFilterMenu As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BarSubParameters As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PanelControl4 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents PanelExpressionFilter As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' A splitter resizes the control docked on its side next to it, so the docking order of the
    ''' panels and splitters sets which panel it adjusts.
    ''' </summary>
    Friend WithEvents SplitterControl1 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents PanelControl15 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents SplitterControl2 As DevExpress.XtraEditors.SplitterControl
    Friend WithEvents PanelControl5 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents btnAddmasterDeskList As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The column fields below it belong to this tree list, and the editor fields give those
    ''' columns their cell editors.
    ''' </summary>
    Friend WithEvents TLGrouping As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ColGroup As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ColAddRemoveGroup As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents btnAddRemoveGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents RepositoryItemImageComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents colOption As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents cmbGroupOption As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents cmbGroup As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    ''' <summary>
    ''' The summary tree list follows the same pattern as the grouping list, with a field column, a
    ''' function column and an add or remove button column.
    ''' </summary>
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
    ''' <summary>
    ''' The sorting tree list pairs a sort field column with a sort type column, each backed by its
    ''' own image combo box.
    ''' </summary>
    Friend WithEvents TLSorting As DevExpress.XtraTreeList.TreeList
    Friend WithEvents colSortField As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents cmbSortFields As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
    Friend WithEvents ColSortType As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents cmbSortTypes As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
End Class

End Namespace
