Imports System.Data.OleDb
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraTab
Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each CheckButton keeps its own Checked state, so several pivot formats can be toggled on at
    ''' once. Nothing declared here makes them exclusive; that would need a shared GroupIndex.
    ''' </summary>
    Friend WithEvents ChkPivotCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkPivotPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Plain TextEdit for the pivot date format, paired with the before and after CheckEdits below.
    ''' Both CheckEdits are separate controls, so both can be checked at the same time unless
    ''' something else prevents it.
    ''' </summary>
    Friend WithEvents TxtPivotDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkPivotAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkPivotAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl14 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Each XtraTabPage under TabControlPivot pairs one PropertyGridControl with one
    ''' PropertyDescriptionControl. A description control shows help for the selected grid row only
    ''' when its PropertyGrid property points at that grid. The pages follow the same format order
    ''' as the check buttons: PDF, XLSX, XLS, HTML, MHT, RTF, DOCX, CSV, Text, Image.
    ''' </summary>
    Friend WithEvents TabControlPivot As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPagePivotPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPagePivotImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionPivotImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridPivotImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    ''' <summary>
    ''' Two wizard pages; the tab controls and editors above and below are laid out as their
    ''' children. Declaring them here does not add them to the wizard's Pages collection.
    ''' </summary>
    Friend WithEvents WizardPageGauge As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPageChart As DevExpress.XtraWizard.WizardPage
    ''' <summary>
    ''' Chart format toggles, declared in a different order from the pivot ones. Match controls by
    ''' name, not by position, when pairing a button with its tab page.
    ''' </summary>
    Friend WithEvents ChkChartRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The chart date format box and its before and after CheckEdits repeat the pivot arrangement
    ''' exactly, so a change to one group usually needs a matching change to the other.
    ''' </summary>
    Friend WithEvents TxtChartDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkChartAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkChartAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' As with the pivot tabs, each chart tab page carries a grid and description pair. Only the
    ''' PDF pair and the XLSX page are declared in this block.
    ''' </summary>
    Friend WithEvents TabControlChart As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageChartPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartXLSX As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' BarButtonItems named by area, format and FullName, FilePath or FileName. A BarButtonItem
    ''' raises ItemClick only once it is placed in a bar, menu or popup owned by a BarManager.
    ''' </summary>
    Friend WithEvents BtnChartMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Finished-report items use the FR prefix. The XLSX full-name item is named BtnFRXLSXFullPath,
    ''' so searches on the FullName suffix will miss it.
    ''' </summary>
    Friend WithEvents BtnFRPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFullPath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Gauge items cover DOCX, CSV and HTML. The HTML group here declares only FullName and
    ''' FilePath.
    ''' </summary>
    Friend WithEvents BtnGaugeDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' ComboBoxEdit accepts free text and also offers a drop-down of its Properties.Items, so a
    ''' value can be typed or picked. Read EditValue or Text for the entered string.
    ''' </summary>
    Friend WithEvents TxtGaugeFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtChartExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtChartFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtFinishedReportExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtFinishedReportFileName As DevExpress.XtraEditors.ComboBoxEdit
    ''' <summary>
    ''' Labels for the mail fields, declared apart from their editors TxtMailTo, TxtCC, TxtSubject
    ''' and TxtBody.
    ''' </summary>
    Friend WithEvents LblCC As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblTo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblSubject As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblBody As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' MemoEdit holds multi-line text, unlike the single-line ComboBoxEdits used for the other mail
    ''' fields.
    ''' </summary>
    Friend WithEvents TxtBody As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' A two-state CheckEdit by default; a third, indeterminate state appears only if AllowGrayed
    ''' is set in its properties.
    ''' </summary>
    Friend WithEvents ChkCombinedExport As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' The wizard page for a single combined export, with its own date format, location, file name
    ''' and preview label.
    ''' </summary>
    Friend WithEvents WizardPageCombinedExport As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LblCombinedFilePreview As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' SimpleButtons raise Click. They sit beside TxtCombinedDateFormat and
    ''' TxtCombinedExportLocation, not inside those editors.
    ''' </summary>
    Friend WithEvents BtnCombinedDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCombinedExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl25 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents ChkCombinedAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkCombinedAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl26 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl27 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' In a CheckedListBoxControl each item has its own check state, read through CheckedItems or
    ''' GetItemChecked. Item text and check state are separate.
    ''' </summary>
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.ComboBoxEdit
    ''' <summary>
    ''' Mail recipient, CC and subject are ComboBoxEdits, so each can hold either typed text or a
    ''' chosen list item.
    ''' </summary>
    Friend WithEvents TxtMailTo As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCC As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSubject As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' A BarSubItem is a container whose links open a submenu. The three combined-export items that
    ''' follow can be linked under it or elsewhere.
    ''' </summary>
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Public Boolean fields start as False. Callers must set this before the form reads it, or it
    ''' stays False.
    ''' </summary>
    Public EditJob As Boolean
    ''' <summary>
    ''' Public reference field that starts as Nothing. Any code that dereferences it relies on the
    ''' caller assigning it first.
    ''' </summary>
    Public ASJob As SchedulerExecution
    ''' <summary>
    ''' Also starts as Nothing. A DataTable assigned here is shared by reference with the caller, so
    ''' changes to its rows are visible on both sides.
    ''' </summary>
    Public SourceTable As DataTable
    ''' <summary>
    ''' Declared without New, so the list is Nothing until something creates it, and calling Add
    ''' before then raises NullReferenceException.
    ''' </summary>
    Private WizardPages As List(Of WizardPageInfo)
    ''' <summary>
    ''' Reference field, Nothing until assigned.
    ''' </summary>
    Private CurrentNavigator As ViewInfo
    ''' <summary>
    ''' Declared without New, so it is Nothing until created. Being typed as List(Of Control), it
    ''' can hold any control, not only text editors.
    ''' </summary>
    Private TxtBoxes As List(Of Control)
    ''' <summary>
    ''' The three private Boolean flags all start as False and change only where code assigns them.
    ''' </summary>
    Private _ineditMode As Boolean
    Private Keypressed As Boolean
    Private _itemclicked As Boolean
    ''' <summary>
    ''' A MemoEdit reference that starts as Nothing. It is not Friend WithEvents, so Handles clauses
    ''' cannot bind to it; its events would need AddHandler.
    ''' </summary>
    Private TempMemo As MemoEdit
End Class
End Namespace
