' Declares the ribbon items, dialogs, grids, tree list columns, editor templates and tab controls
' of a DevExpress ribbon form as WithEvents fields, so any part of this partial class can bind
' their events with Handles clauses. Reassigning such a field detaches those handlers from the old
' object and attaches them to the new one.
Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents BtnRefreshLogs As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lblNETVersion As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl62 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnOpenViewLocation As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnInspectView As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCommunity As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCommunity As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupSpecialInfo As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnNews As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' ShowDialog on this dialog blocks until the user closes it and returns a DialogResult.
    ''' </summary>
    Friend WithEvents OfdAddTableFromView As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BtnAddDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRefreshDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditDatabaseFile As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteDatabaseFile As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' A popup menu stays hidden until code calls one of its show methods.
    ''' </summary>
    Friend WithEvents PMDatabaseFiles As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAppend As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents XtraTabPage1 As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' A grid control can own several views, but only its main view or a view bound to a detail
    ''' level is displayed.
    ''' </summary>
    Friend WithEvents GridWRLogs As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView6 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView3 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents TxtLogDays As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblDays As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Each click on a check item flips its Checked state and raises CheckedChanged.
    ''' </summary>
    Friend WithEvents ChkEnableSlideShow As DevExpress.XtraBars.BarCheckItem
    ''' <summary>
    ''' Its current value is read from this item's EditValue, because the repository item it uses
    ''' only supplies editor settings.
    ''' </summary>
    Friend WithEvents BarItemSlideshowInterval As DevExpress.XtraBars.BarEditItem
    ''' <summary>
    ''' This is a repository item, an editor template rather than a control on the form. Its
    ''' settings apply to the bar edit item that uses it.
    ''' </summary>
    Friend WithEvents TxtSlideShowInterval As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents BarStaticItem3 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents ChkRestoreBetweenSlides As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents SplitContainerDeepSee As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents TLColumnMeasuresDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TreeListColumn8 As DevExpress.XtraTreeList.Columns.TreeListColumn
    ''' <summary>
    ''' This is also a repository item. Its button events come from the in-place editor in tree list
    ''' cells, not from a standalone button.
    ''' </summary>
    Friend WithEvents BtnRemoveMeasure As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents TLColumnCube As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents TLColumnCubeValue As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents MDXTabControl As DevExpress.XtraTab.XtraTabControl
End Class
End Namespace
