' Declares the designer-created controls of the VDMMain ribbon form: a log grid with two
' alternative views, slideshow settings in the ribbon bar, and a set of tree lists, tab pages and
' split containers beside a pivot grid, each held in a Friend WithEvents field so that Handles
' clauses in other parts of this partial class can bind to it.
Imports BRATAREX.Reports
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars.Localization
Imports DevExpress.XtraBars
Imports DevExpress.XtraTab
Imports DevExpress.Utils.Cached
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Ribbon.ViewInfo
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars.Docking2010.Views.WindowsUI

Namespace BRATAREX
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' Handles clauses bind through these WithEvents fields, so assigning a new instance to one
    ''' moves its handlers to the new control and detaches the old one.
    ''' </summary>
    Friend WithEvents BtnAppend As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' A GridControl shows only one of GridView6 and CardView3 as its MainView at a time; the other
    ''' can serve only as a level or pattern view.
    ''' </summary>
    Friend WithEvents GridWRLogs As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView6 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView3 As DevExpress.XtraGrid.Views.Card.CardView
    ''' <summary>
    ''' This is a plain TextEdit with no mask set here, so its value arrives as text and may be
    ''' empty or non-numeric.
    ''' </summary>
    Friend WithEvents TxtLogDays As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblDays As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' A BarCheckItem keeps its own Checked state and toggles it on each click, so code reads the
    ''' state from the item rather than tracking it.
    ''' </summary>
    Friend WithEvents ChkEnableSlideShow As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BarItemSlideshowInterval As DevExpress.XtraBars.BarEditItem
    ''' <summary>
    ''' BarItemSlideshowInterval draws its editor from this repository item; the entered value is
    ''' read from the bar item's EditValue, not from this item.
    ''' </summary>
    Friend WithEvents TxtSlideShowInterval As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents BarStaticItem3 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents ChkRestoreBetweenSlides As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents SplitContainerDeepSee As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PivotCubePreview As DevExpress.XtraPivotGrid.PivotGridControl
    ''' <summary>
    ''' TLMeasures, TLColumnGroups, TLRowGroups and TLCubeFilter are each declared with a
    ''' description column, a value column and one numbered column.
    ''' </summary>
    Friend WithEvents TLMeasures As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnMeasuresDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TreeListColumn8 As DevExpress.XtraTreeList.Columns.TreeListColumn
    ''' <summary>
    ''' One repository button edit serves every cell of the column that uses it, so its button
    ''' events arrive from the active in-place editor, not from a particular node.
    ''' </summary>
    Friend WithEvents BtnRemoveMeasure As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents TLMDXFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnCube As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TLColumnCubeValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    ''' <summary>
    ''' An XtraTabControl shows one page at a time; SelectedTabPage tells which page is active.
    ''' </summary>
    Friend WithEvents MDXTabControl As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageColumnRowsMeasures As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents TabPageMDXFilter As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' A SplitContainerControl holds exactly two panels, Panel1 and Panel2, and either one can be
    ''' collapsed.
    ''' </summary>
    Friend WithEvents SplitContainerColumnsAndRows As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents SplitContainerMeasuresAndFilters As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents TLColumnGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TreeListColumn9 As DevExpress.XtraTreeList.Columns.TreeListColumn
    ''' <summary>
    ''' Each tree list has its own remove editor, so changing this one's buttons or handlers leaves
    ''' the other lists' remove editors untouched.
    ''' </summary>
    Friend WithEvents BtnRemoveColumnGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents TLRowGroups As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnRowDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TreeListColumn11 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents BtnRemoveRowGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents TLCubeFilter As DevExpress.XtraTreeList.TreeList
    Friend WithEvents TLColumnFilterDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TreeListColumn6 As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents BtnRemoveCubeFilter As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents TLColumnValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TLColumnRowValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TLColumnMeasuresValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TLColumnFilterValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    ''' <summary>
    ''' BarButtonItem clicks arrive through the item's ItemClick event, whichever bar or menu link
    ''' shows the item.
    ''' </summary>
    Friend WithEvents BtnExpandAllMDX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCollapseAllMDX As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' A PopupMenu stays hidden until it is shown, for example by ShowPopup at a screen point or as
    ''' the drop-down of a bar button.
    ''' </summary>
    Friend WithEvents PMMDXCube As DevExpress.XtraBars.PopupMenu
    ''' <summary>
    ''' Unlike the bar items above, this is a standalone SimpleButton, so it raises Click rather
    ''' than ItemClick.
    ''' </summary>
    Friend WithEvents BtnSendToPivotTab As DevExpress.XtraEditors.SimpleButton
#End Region


End Class
End Namespace
