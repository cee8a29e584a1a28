' Declares the ribbon form's bar items as form-level fields so they can be reached and wired up by
' name. Each field is declared WithEvents, so any handler bound to it through a Handles clause
' follows whatever object the field currently holds. Assigning a new item to one of these fields
' detaches such handlers from the old item and attaches them to the new one. The fields hold no
' logic of their own.
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraEditors
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Paint
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Drawing
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.Spreadsheet

Imports System.Linq.Dynamic
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils.Frames
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.Odbc

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' BarCheckItem keeps a Checked state that flips on each click, so the four items from here
    ''' down act as on/off options rather than one-shot commands.
    ''' </summary>
    Friend WithEvents chkClientSideSorting As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ImpliedANDToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents chkSelectDistinct As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents SummaryOnlyViewToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    ''' <summary>
    ''' BarButtonItem only raises a click and keeps no state, so each export or help command from
    ''' here down runs once per press.
    ''' </summary>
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
    ''' <summary>
    ''' A repository item is an editor template rather than a visible control, and its settings
    ''' apply wherever a bar edit item or grid cell references it.
    ''' </summary>
    Friend WithEvents RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
    ''' <summary>
    ''' BarStaticItem shows text or an image without acting as a command, which suits these three
    ''' status indicators.
    ''' </summary>
    Friend WithEvents tssClientSideGrouping As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssClientSideSorting As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents tssASJobError As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents AddEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AddNotEqualSpeedFilterToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CreateLocalListToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsChangeColumnNameToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents HideColumnToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' BarSubItem opens a dropdown listing the links added to it, and it runs no command itself.
    ''' </summary>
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
    ''' <summary>
    ''' Each grouping option keeps its own Checked flag, while the remove item beneath it is a plain
    ''' button with no state.
    ''' </summary>
    Friend WithEvents GroupByMonthToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents GroupByQuarterToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents GroupByYearToolStripMenuItem As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents RemoveGroupByToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InsertListToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
