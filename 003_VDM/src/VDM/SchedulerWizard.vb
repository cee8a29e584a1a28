' Sets up the scheduler wizard when it loads, either editing an existing job or starting a new
' one. When EditJob is True, the job already in ASJob is used as given. Otherwise a new
' SchedulerExecution is created, takes its view from Form1, and gets the details and summary data
' warehouse settings held in _SchedulerWizardDataWarehouse. FillJobDetailsForEditing runs on both
' paths. Callers must set EditJob, and ASJob when editing, before the form loads.
Imports DevExpress.XtraEditors
Imports VB = Microsoft.VisualBasic
Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents BtnAddReservedWordBody As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordBody As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAddReservedWordSubject As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordSubject As DevExpress.XtraBars.PopupMenu
    Friend WithEvents LblInvalidCharsDetails As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsSummary As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsPivot As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsChart As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsFinishedReport As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents ChkEmbedFinishedReport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtDetailsDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl20 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl21 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl28 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkExportDataStorage As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkIncludeInJobEmail As DevExpress.XtraEditors.CheckEdit

    ''' <summary>
    ''' When True, Load leaves ASJob as the caller set it instead of replacing it with a new job.
    ''' </summary>
    Public EditJob As Boolean
    ''' <summary>
    ''' The job the wizard works on; Load replaces it with a fresh instance unless EditJob is True.
    ''' </summary>
    Public ASJob As SchedulerExecution
    ''' <summary>
    ''' Read only on the new-job path of Load, as the source of the warehouse settings copied into
    ''' the job.
    ''' </summary>
    Private _SchedulerWizardDataWarehouse As ViewInfo

    Private Sub SchedulerWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If EditJob Then
            FillJobDetailsForEditing()
        Else
            ' New-job path: the job starts empty apart from the view taken from Form1's current
            ' appearance options.
            ASJob = New SchedulerExecution()
            ASJob.View = Form1.GetViewAppearanceOptions.View
            FillJobDetailsForEditing()

            ' Data warehouse
            ASJob.DataWarehouseDetails = _SchedulerWizardDataWarehouse.DataWarehouseDetails
            ASJob.DataWarehouseDetailsAppend = _SchedulerWizardDataWarehouse.DataWarehouseDetailsAppend
            ASJob.DataWarehouseDetailsConnection = _SchedulerWizardDataWarehouse.DataWarehouseDetailsConnection
            ASJob.DataWarehouseDetailsTable = _SchedulerWizardDataWarehouse.DataWarehouseDetailsTable


            ' The summary settings are copied the same way as the details ones: the value, append
            ' mode, connection and table each separately.
            ASJob.DataWarehouseSummary = _SchedulerWizardDataWarehouse.DataWarehouseSummary
            ASJob.DataWarehouseSummaryAppend = _SchedulerWizardDataWarehouse.DataWarehouseSummaryAppend
            ASJob.DataWarehouseSummaryConnection = _SchedulerWizardDataWarehouse.DataWarehouseSummaryConnection
            ASJob.DataWarehouseSummaryTable = _SchedulerWizardDataWarehouse.DataWarehouseSummaryTable
        End If

    End Sub


End Class
End Namespace
