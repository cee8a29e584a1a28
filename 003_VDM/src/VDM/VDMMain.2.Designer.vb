Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors.Filtering
Imports System.Runtime.InteropServices.ComTypes
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.Data.Filtering
Imports System.Security.Cryptography
Imports DevExpress.XtraCharts
Imports DevExpress.Utils.Drawing.Helpers
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraExport
Imports DevExpress.XtraPrinting
Imports System.Drawing.Imaging
Imports DevExpress.XtraRichEdit
Imports System.Web.UI
Imports System.Data.OleDb
Imports DevExpress.DataAccess.Sql
Imports System.Drawing.Drawing2D
Imports DevExpress.XtraPivotGrid.Customization
Imports DevExpress.XtraBars.Ribbon.Gallery
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraGrid.Views.Base
Imports System.Web
Imports Newtonsoft.Json
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Spreadsheet
Namespace VDM
Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents btnPrintChart As BarButtonItem
    Friend WithEvents menuDetailsExport As BarSubItem

    Friend WithEvents menuSummaryExport As BarSubItem


    Friend WithEvents menuPivotExport As BarSubItem
    Friend WithEvents btnExportPivotPDF As BarButtonItem
    Friend WithEvents btnExportPivotHTML As BarButtonItem
    Friend WithEvents btnExportPivotCSV As BarButtonItem
    Friend WithEvents btnExportPivotXLSX As BarButtonItem
    Friend WithEvents btnExportPivotXLS As BarButtonItem
    Friend WithEvents btnExportPivotRTF As BarButtonItem
    Friend WithEvents menuChartExport As BarSubItem

    Friend WithEvents btnEditExpression As BarButtonItem
    Friend WithEvents btnAddColumnSummary As BarButtonItem
    Friend WithEvents btnEditExpressionSummary As BarButtonItem
    Friend WithEvents chkEnableGroupFooterDetails As BarCheckItem
    Friend WithEvents btnExportGauge As BarButtonItem
    Friend WithEvents btnDecimalType As BarButtonItem
    Friend WithEvents msExpressionDataType As BarSubItem
    Friend WithEvents btnIntegerType As BarButtonItem
    Friend WithEvents btnBooleanType As BarButtonItem
    Friend WithEvents btnDateTimeType As BarButtonItem
    Friend WithEvents btnClearGridMemory As BarButtonItem
    Friend WithEvents btnQuickAutoScheduleSetup As BarButtonItem
    Friend WithEvents btnRemoveUnboundColumn As BarButtonItem
    Friend WithEvents btnSummaryRemoveUnboundColumn As BarButtonItem
    Friend WithEvents MenuFormatColumnPivot As BarSubItem
    Friend WithEvents btnPivotDateOption3 As BarButtonItem
    Friend WithEvents btnPivotDateOption4 As BarButtonItem
    Friend WithEvents btnPivotDateOption5 As BarButtonItem
    Friend WithEvents btnPivotDateOption6 As BarButtonItem
    Friend WithEvents btnPivotAlignOption1 As BarButtonItem
    Friend WithEvents btnPivotAlignOption2 As BarButtonItem
    Friend WithEvents btnPivotSum As BarButtonItem
    Friend WithEvents btnPivotCount As BarButtonItem
    Friend WithEvents btnPivotAVG As BarButtonItem
End Class
End Namespace
