' These are field declarations for the VDMMain ribbon form: tree-list columns, repository editors,
' ribbon bar items, grids, dialogs and timers. Every field is declared WithEvents, so Handles
' clauses in the class can attach to its events. Assigning a new instance to a field moves those
' handlers to it. A field stays Nothing until it is assigned, and Option Explicit On makes every
' variable in the file need a declaration.
Option Explicit On

Imports System
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports DevExpress.Dashboard
Imports DevExpress.DashboardCommon
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Net.WebRequestMethods
Imports System.Linq.Dynamic
Imports VDM.VDMMain
Imports VDM.VDMMod
Imports System.Threading
Imports DevExpress.CodeParser
Imports Oracle.ManagedDataAccess.Client
Imports U2
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Repository items such as btnAddRemoveSort are editor templates that tree-list columns use to
    ''' edit cells, rather than standalone controls; events declared on the repository item fire for
    ''' every cell using it.
    ''' </summary>
    Friend WithEvents ColAddRemoveSort As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents btnAddRemoveSort As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents ColReturnedName As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents txtReturnedNameSummary As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents colGroupReturnedName As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents btnApplyFilterGroup As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnUpdateFilterGroupMenu As BarButtonItem
    ''' <summary>
    ''' txtFilterStatement and txtDataSetFilter are full RichEditControl instances rather than plain
    ''' text boxes, so their text is reached through the document API that is imported from
    ''' XtraRichEdit.API.Native.
    ''' </summary>
    Friend WithEvents txtFilterStatement As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents ImgCollectionHeaders As DevExpress.Utils.ImageCollection
    Friend WithEvents NbiViewErrors As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageViewErrors As DevExpress.XtraBars.Navigation.NavigationPage
    ''' <summary>
    ''' GridViewErrors is typed as a GridControl, not a view; GridView5 and CardView2 are the view
    ''' objects that a GridControl can display.
    ''' </summary>
    Friend WithEvents GridViewErrors As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView5 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView2 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents txtDataSetFilter As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents txtReturnedNameGroup As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents chkReplaceNumericNulls As BarCheckItem
    Friend WithEvents BtnCreateEditValueList As BarButtonItem
    Friend WithEvents tvColumnDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents SplitContainerParameterDescription As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents RepositoryItemTextEdit5 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents btnAtTodayXYearsOut As BarButtonItem
    Friend WithEvents btnAtTodayXMonthsAgo As BarButtonItem
    Friend WithEvents btnAtTodayXMonthsOut As BarButtonItem
    Friend WithEvents brlcCacheFunctions As BarLinkContainerItem
    Friend WithEvents chkINORDER As BarCheckItem
    Friend WithEvents BtnSaveEncrypted As BarButtonItem
    ''' <summary>
    ''' Each of these three FolderBrowserDialog fields is a separate dialog instance, so each keeps
    ''' its own SelectedPath between uses.
    ''' </summary>
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents FolderBrowserDialogAS As FolderBrowserDialog
    Friend WithEvents fbdLookupDirectory As FolderBrowserDialog
    Friend WithEvents BtnRebuildVoV As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnAtWRUsername As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWRRole As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAtWREmail As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' These are Windows Forms timers, so their Tick events are raised on the UI thread and
    ''' handlers can touch controls directly.
    ''' </summary>
    Friend WithEvents TmrHeartbeat As System.Windows.Forms.Timer
    Friend WithEvents TmrIdleTimeout As System.Windows.Forms.Timer
    Friend WithEvents chkSelectTop As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BtnAddNewGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnRemoveGrid As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' In the ribbon, a RibbonPageCategory holds RibbonPages and a RibbonPage holds
    ''' RibbonPageGroups, so these three fields form one level each of that hierarchy.
    ''' </summary>
    Friend WithEvents GridCategory As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents RbnPageGridOptions As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RbnPageGroupGrid As DevExpress.XtraBars.Ribbon.RibbonPageGroup
End Class
End Namespace
