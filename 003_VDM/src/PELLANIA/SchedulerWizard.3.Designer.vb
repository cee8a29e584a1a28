Imports System.Drawing.Text
Imports System.ServiceProcess

Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource

Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.Utils.Commands
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraTab
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner

Namespace PELLANIA
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents ChkChartText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkChartPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkChartAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkChartAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl17 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TabControlChart As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageChartPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageChartImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionChartImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridChartImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents WizardPageFinishedReport As DevExpress.XtraWizard.WizardPage
    Friend WithEvents ChkFinishedReportRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkFinishedReportPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl22 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportDateFormat As DevExpress.XtraEditors.TextEdit
End Class
End Namespace
