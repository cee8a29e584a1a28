' Declares the controls and state of a DevExpress XtraForm laid out as a wizard. Each output kind
' (details, summary, pivot, gauge, chart, finished report and combined) has a pair of ComboBoxEdit
' fields for export location and file name. Mail To, CC, subject and body editors and bar button
' items sit alongside them. Because every control field is WithEvents, methods in other parts of
' this partial class can attach to its events through Handles clauses. The last block holds
' form-wide state: the edit flag, the SchedulerExecution job, a source DataTable, a ViewInfo
' report, a parameters flag and the current MemoEdit.
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The Summary bar buttons come in text and image sets; the combined export has its own full
    ''' name, file path and file name buttons further down.
    ''' </summary>
    Friend WithEvents BtnSummaryTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' ComboBoxEdit lets the user either type a value or pick one from its drop-down list.
    ''' </summary>
    Friend WithEvents TxtJobName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtDetailsExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtDetailsFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSummaryExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSummaryFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtGaugeExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtGaugeFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtChartExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtChartFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtFinishedReportExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtFinishedReportFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LblCC As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblTo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblSubject As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblBody As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtBody As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents ChkCombinedExport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents WizardPageCombinedExport As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LblCombinedFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnCombinedDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCombinedExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl25 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents ChkCombinedAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkCombinedAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl26 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl27 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' CheckedListBoxControl keeps a checked state for each item.
    ''' </summary>
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtMailTo As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCC As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSubject As DevExpress.XtraEditors.ComboBoxEdit
    ''' <summary>
    ''' Unlike the other text fields here, the combined date format is a plain TextEdit, so it has
    ''' no drop-down list.
    ''' </summary>
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Boolean fields start as False until set.
    ''' </summary>
    Public EditJob As Boolean
    ''' <summary>
    ''' Being public, the job object is Nothing until something outside or inside the form assigns
    ''' it.
    ''' </summary>
    Public ASJob As SchedulerExecution
    Public SourceTable As DataTable
    Private Report As ViewInfo

    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private ParametersCreated As Boolean
    ''' <summary>
    ''' Starts as Nothing; among the fields declared here, TxtBody is the one MemoEdit it could
    ''' refer to.
    ''' </summary>
    Private SelectedTXTEdit As DevExpress.XtraEditors.MemoEdit
End Class
