' Declares the controls and shared state of a DevExpress XtraForm that acts as a scheduler wizard.
' Each control sits in a Friend WithEvents field. Any method in the class with a Handles clause on
' that field is wired to the control's events, and assigning a new instance to the field rewires
' those handlers. The controls cover export naming and location choices for several output
' formats, a combined export, reserved-word popup menus for a subject and a body, per-section date
' value boxes and invalid-character labels. Below them, private constants and fields hold mode
' strings and state kept between events.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports System.Net.Mail
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraVerticalGrid.Events

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Bar button items grouped by output format (DOCX, CSV, HTML, image, PDF, XLSX, XLS, MHT, RTF,
    ''' text), with full name, file path and file name entries. As BarButtonItem instances they
    ''' appear through bars or popup menus rather than being placed on the form directly.
    ''' </summary>
    Friend WithEvents BtnGaugeDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The pivot section has the same three CSV naming entries as the gauge formats above.
    ''' </summary>
    Friend WithEvents BtnPivotCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFilePath As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Combined export settings: an enable checkbox, file name, export location and date format
    ''' text boxes, checkboxes for adding the date before or after the name, and a label for a
    ''' preview of the resulting file name.
    ''' </summary>
    Friend WithEvents LblCombinedFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnCombinedDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCombinedExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl25 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkCombinedAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkCombinedAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl26 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl27 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkCombinedExport As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' Sub-menu item for the bar manager, which can group bar button items such as the three
    ''' combined export naming entries below it.
    ''' </summary>
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ChkAttachFile As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' Each PopupMenu pairs with the button item beside it; a PopupMenu is not a visible control
    ''' and only appears when shown at a point.
    ''' </summary>
    Friend WithEvents BtnAddReservedWordBody As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordBody As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAddReservedWordSubject As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordSubject As DevExpress.XtraBars.PopupMenu
    ''' <summary>
    ''' One invalid-character label per section (details, summary, pivot, chart, finished report),
    ''' matching the section names used by the date value boxes below.
    ''' </summary>
    Friend WithEvents LblInvalidCharsDetails As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsSummary As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsPivot As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsChart As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsFinishedReport As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The Global prefix resolves DevExpress from the root namespace, so a project namespace or
    ''' type named DevExpress cannot shadow the library types.
    ''' </summary>
    Friend WithEvents SVGParametersImageCollection As Global.DevExpress.Utils.SvgImageCollection
    Friend WithEvents ChkEmbedFinishedReport As Global.DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl2 As Global.DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Date value text boxes, one per section, each declared after its label.
    ''' </summary>
    Friend WithEvents TxtDetailsDateValue As Global.DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl19 As Global.DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryDateValue As Global.DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl20 As Global.DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotDateValue As Global.DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl21 As Global.DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartDateValue As Global.DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl28 As Global.DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportDateValue As Global.DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkExportDataStorage As Global.DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkIncludeInJobEmail As Global.DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkAIAnalysis As DevExpress.XtraEditors.CheckEdit

    ''' <summary>
    ''' Display strings for the two value modes. Keeping them as constants means every use in this
    ''' class gets identical text, including the space in the second.
    ''' </summary>
    Private Const DateValueMode As String = "Date"
    Private Const ReservedWordValueMode As String = "Reserved Word"
    ''' <summary>
    ''' Tag text for buttons that switch between the date and reserved-word modes; Tag is an Object,
    ''' so a match needs this exact string value.
    ''' </summary>
    Private Const DateReservedModeButtonTag As String = "DateReservedMode"

    ''' <summary>
    ''' Public so whoever creates the form can set it before showing it; a Boolean field starts
    ''' False.
    ''' </summary>
    Public EditJob As Boolean
    ''' <summary>
    ''' Public reference that is Nothing until assigned, so reading its members needs it set first.
    ''' </summary>
    Public ASJob As SchedulerExecution

    ''' <summary>
    ''' Point is a structure, so this starts at (0, 0), not Nothing, until a position is stored.
    ''' </summary>
    Private MouseDownPos As Point
    ''' <summary>
    ''' A class-level Dim is Private; the reference is Nothing until assigned.
    ''' </summary>
    Dim Report As ViewInfo
    ''' <summary>
    ''' Starts False until set.
    ''' </summary>
    Dim ParametersCreated As Boolean
    ''' <summary>
    ''' Holds one MemoEdit reference at a time and is Nothing until one is assigned.
    ''' </summary>
    Private SelectedTXTEdit As MemoEdit
End Class
