' Declares part of a bulk scheduler wizard form: editor fields for export file names and
' locations, mail fields and a combined-export page, plus the state that drives it. On load, the
' form either reuses the job it was handed or creates a new SchedulerExecution, and then calls
' LoadJob in both cases. GetSourceTableColumnNamesList reads SourceTable, so that table must be
' assigned before the method is called.
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraWizard
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars
Imports DevExpress.Utils.Serializing
Imports PELLANIA.SimulationRun
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Net.Mail
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraScheduler.Internal
Imports PELLANIA.SimulationWizard

Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Designer-managed controls; WithEvents lets handlers in other parts of this partial class
    ''' attach to them with Handles clauses.
    ''' </summary>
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
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtMailTo As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCC As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSubject As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Read once, in the Load handler, so the caller must set it before showing the form.
    ''' </summary>
    Public EditJob As Boolean

    ''' <summary>
    ''' When EditJob is True, Load does not assign this field, so the caller must supply the job to
    ''' edit.
    ''' </summary>
    Public ASJob As SchedulerExecution


    ''' <summary>
    ''' Supplied by the caller; it is only read here, to list its column names.
    ''' </summary>
    Public SourceTable As DataTable

    Private Sub SchedulerWizardbulk_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If EditJob Then
            LoadJob()
        Else
            ASJob = New SchedulerExecution()
            ' The new job takes its View from whichever MDI child is active when the wizard opens,
            ' so a child window must be active at that moment.
            ASJob.View = frmmdimain.ActiveMdiChild.View
            LoadJob()

        End If

    End Sub
    ''' <summary>
    ''' Returns the names in the table's column order. For example, columns Id and Name give {"Id",
    ''' "Name"}, and a table with no columns gives an empty list. If SourceTable is Nothing, the For
    ''' Each loop throws.
    ''' </summary>
    Private Function GetSourceTableColumnNamesList() As ICollection
        Dim ColumnList As New List(Of String)
        For Each Column As DataColumn In SourceTable.Columns
            ColumnList.Add(Column.ColumnName)
        Next
        Return ColumnList
    End Function

End Class
End Namespace
