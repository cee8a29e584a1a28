' Declares the ribbon, navigation and panel controls that the rest of VDMMain works with. These
' cover grid text alignment and time-format buttons, grid renaming, the view-of-views panels and
' buttons, property grids with their description controls, row-color pickers, and the database
' connection commands. Each is a Friend WithEvents field, so other code in the assembly reaches it
' by name and handlers attach through Handles clauses; this part holds no logic of its own.
Imports System.IO   'Input Output
Imports DevExpress.PivotGrid.ConditionalFormatting
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo
Imports DevExpress.XtraGrid.Views.Grid
Imports BRATAREX.DBL

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' WithEvents lets methods in this class attach to these items with a Handles clause. Assigning
    ''' a new object to a field moves those handlers to it and detaches them from the old one. Until
    ''' a field is assigned, it holds Nothing and none of its handlers are attached.
    ''' </summary>
    Friend WithEvents MenuGridTextAlign As DevExpress.XtraBars.BarSubItem
    ''' <summary>
    ''' Left, right and center alignment are three separate BarButtonItem fields, with center
    ''' declared further down, so a shared handler must list all three in its Handles clause.
    ''' </summary>
    Friend WithEvents BtnAlignLeft As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAlignRight As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' A BarSubItem only opens a drop-down of bar item links; declaring the time and text buttons
    ''' next to it does not place them inside it.
    ''' </summary>
    Friend WithEvents MenuGridTime As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnTime1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTime2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnTime3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnText As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNone As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MenuFormatColumnSummary As DevExpress.XtraBars.BarSubItem
    Friend WithEvents MenuFormatColumnDetails As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnRenameGrid As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents lblSelectedGrid As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents BtnAlignCenter As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents nbiViewOfViews As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavPageViewOfViews As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents PnlVoVGrids As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' A PropertyDescriptionControl shows the description of the focused row of the
    ''' PropertyGridControl it is linked to, and each grid here has a matching description field.
    ''' </summary>
    Friend WithEvents PropertyGridDescView As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridView As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyGridDescVoV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridVoV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents BtnAddVoVView As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PanelVoVs As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnClearVoVLinks As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PropertyDescriptionSettings As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSettings As DevExpress.XtraVerticalGrid.PropertyGridControl
    ''' <summary>
    ''' A BarCheckItem keeps its own checked state between clicks, unlike the BarButtonItem fields
    ''' here.
    ''' </summary>
    Friend WithEvents ChkAlternateRowColors As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents CpEvenRows As DevExpress.XtraBars.BarEditItem
    ''' <summary>
    ''' A BarEditItem draws its editor from a repository item such as this color picker, and the
    ''' picked color is read from the BarEditItem's EditValue, not from the repository item.
    ''' </summary>
    Friend WithEvents RepositoryItemColorPickEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit
    Friend WithEvents CpOddRows As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RepositoryItemColorPickEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemColorPickEdit
    Friend WithEvents RbnPageGridRows As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnOpenConnection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNewConnection As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' A RibbonPage shows RibbonPageGroups, and each group shows links to bar items such as the
    ''' connection buttons below.
    ''' </summary>
    Friend WithEvents DatabaseRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroupConnections As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' Bar buttons report presses through ItemClick, so connection commands added here take effect
    ''' once a handler is attached to that event.
    ''' </summary>
    Friend WithEvents BtnLoadAllConnections As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSnapshot As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroupDataWarehouse As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BtnDisconnect As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddFavorite As DevExpress.XtraBars.BarButtonItem
End Class
