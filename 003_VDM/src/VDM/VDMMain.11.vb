' Turns one auto-scheduler job record, given as a string array, into a scheduler view plus
' execution and places it on the main form's scheduler queue. LoadASJobToQueue parses the array
' through SchedulerJob and registers a SchedulerView in the shared VDMMain.Views list. It loads
' that view's definition from the job's file when the file exists. It then builds a
' SchedulerExecution whose Details, Summary, Pivot, Chart, Gauge and FinishedReport sections all
' get the same format flags, export location, delimiter and overwrite rule. Job parameter values
' are merged onto cloned view parameters, the run is tagged with the current user's session data,
' and usage counters are bumped. Option Compare Text makes every string comparison in this file
' case-insensitive, including the parameter-name match below.
Option Compare Text

Imports VDM.VDMUsage
Imports VDM.CryptoHelper
Imports System.IO
Imports System.Linq.Dynamic
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports DevExpress.ExpressApp.Win.Design
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.DXErrorProvider
Imports VDM.VDMUsage.Report
Imports VDM.VDMTables
Imports System.Drawing
Imports System.Data.Common
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Commands
Imports DevExpress.XtraScheduler.Drawing

Imports DevExpress.XtraEditors
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors.Controls
Imports System.Net.Mail
Imports System.Web
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpellChecker.Parser
Imports My.Resources
Imports VDM.LanguageManager
Imports VDM.VDMFunctions
Imports VDM.VDMTypes
Imports VDM.VDMViewTypes
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraReports.UI
Imports System.Reflection.Emit
Imports VDM.clsFunctorPair
Imports DevExpress.DashboardCommon.Editors
Imports DevExpress.DataProcessing
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports VDM.VDMViews
Imports DevExpress.CodeParser
Imports DevExpress.Utils.CommonDialogs.Internal
Imports VDM.VDMMain.EmailToTicket
Imports DevExpress.XtraScheduler.Drawing.CustomDrawObjects
Imports DevExpress.Office.Utils
Imports VDM.VDMMain
Imports VDM.Util
Imports VDM.VDMViewTypes.clsSchReportView
Imports VDM.VDMViews.clsVDMView

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Dim QueryStringTable As System.Data.DataTable

    ''' <summary>
    ''' Builds and enqueues one execution from a raw job array; nothing is returned, and the queue
    ''' plus VDMMain.Views are changed as side effects.
    ''' </summary>
    Private Sub LoadASJobToQueue(pJobArr() As String, pPassed As Boolean)

        Dim vSchedulerJob As New SchedulerJob
        ' All job settings read below come from this parsed AutoSchedulerJob, so the array layout
        ' is handled entirely by LoadASJobFromArray.
        Dim vASJob As AutoSchedulerJob = vSchedulerJob.LoadASJobFromArray(pJobArr)

        Dim vView As New SchedulerView
        ' The view is keyed by the job's full file path and is added to the shared Views list
        ' before its definition is loaded, so it is registered even when the file is missing.
        vView.View = vASJob.FileName
        VDMMain.Views.Add(vView)
        If File.Exists(vASJob.FileName) Then
            vView.LegacyInfoView = ImportFromFile(vASJob.FileName, False, True, Nothing)
        Else
            ' A missing file yields an empty ViewInfo, so the parameter-copy loop below still has
            ' a Parameters collection to walk.
            vView.LegacyInfoView = New ViewInfo()
        End If
        ' JobName is set from the file name here but replaced with ctVDMASQueue further down, so
        ' the file-based name does not survive to the queue.
        Dim vSchedulerExecution As New SchedulerExecution With
            {.JobName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName),
             .ConnectionProfileName = vASJob.ConnectionProfile,
             .SeparateSession = vASJob.SeparateInstance,
                       .EmailOnFailure = vASJob.EmailOnFailure,
                       .FailureEmailProfile = vASJob.EmailFailureProfile,
                       .EmailOnSuccess = vASJob.EmailOnSuccess,
                       .SuccessEmailProfile = vASJob.EmailProfile,
                       .EmailAttachments = vASJob.EmailDelivery,
                       .EmailAttachmentsProfile = vASJob.SelectedEmailProfile,
                       .EmailTo = vASJob.MailTo,
                       .EmailCC = vASJob.MailCC,
                       .MailBody = vASJob.MailBody,
                       .MailSubject = vASJob.MailSubject,
                      .NoDataNoExport = vASJob.NoDataNoExport
            }

        vSchedulerExecution.Details.Enabled = vASJob.Details
        ' Only a False OverWrite turns on date stamping of output names; when OverWrite is True,
        ' AddDateAfter keeps whatever default the section already has. The same rule is repeated
        ' for every section below.
        If vASJob.OverWrite = False Then
            vSchedulerExecution.Details.AddDateAfter = True
        End If
        vSchedulerExecution.Details.DateFormat = ctRptDateFormat
        ' Output names are the job file's bare name plus a section suffix, e.g.
        ' "C:\Jobs\Sales.vdm" gives "Sales" followed by ctDetails.
        vSchedulerExecution.Details.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctDetails
        vSchedulerExecution.Details.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.Details.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.Details.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.Details.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.Details.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.Details.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.Details.Text.Enabled = vASJob.AdvText
        ' The job's delimiter is applied to text export in each section.
        vSchedulerExecution.Details.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.Details.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.Details.HTML.Enabled = vASJob.AdvHTML

        ' Summary mirrors Details and differs only in its enable flag and ctSummary suffix.
        vSchedulerExecution.Summary.Enabled = vASJob.Summary
        If vASJob.OverWrite = False Then
            vSchedulerExecution.Summary.AddDateAfter = True
        End If
        vSchedulerExecution.Summary.DateFormat = ctRptDateFormat
        vSchedulerExecution.Summary.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctSummary
        vSchedulerExecution.Summary.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.Summary.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.Summary.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.Summary.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.Summary.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.Summary.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.Summary.Text.Enabled = vASJob.AdvText
        vSchedulerExecution.Summary.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.Summary.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.Summary.HTML.Enabled = vASJob.AdvHTML

        ' Pivot is switched on by AdvPivot, unlike Details and Summary, which use plain job flags.
        vSchedulerExecution.Pivot.Enabled = vASJob.AdvPivot
        If vASJob.OverWrite = False Then
            vSchedulerExecution.Pivot.AddDateAfter = True
        End If
        vSchedulerExecution.Pivot.DateFormat = ctRptDateFormat
        vSchedulerExecution.Pivot.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctPivot
        vSchedulerExecution.Pivot.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.Pivot.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.Pivot.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.Pivot.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.Pivot.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.Pivot.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.Pivot.Text.Enabled = vASJob.AdvText
        vSchedulerExecution.Pivot.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.Pivot.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.Pivot.HTML.Enabled = vASJob.AdvHTML

        ' Chart follows the same pattern, enabled by AdvChart and suffixed with ctChart.
        vSchedulerExecution.Chart.Enabled = vASJob.AdvChart
        If vASJob.OverWrite = False Then
            vSchedulerExecution.Chart.AddDateAfter = True
        End If
        vSchedulerExecution.Chart.DateFormat = ctRptDateFormat
        vSchedulerExecution.Chart.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctChart
        vSchedulerExecution.Chart.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.Chart.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.Chart.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.Chart.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.Chart.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.Chart.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.Chart.Text.Enabled = vASJob.AdvText
        vSchedulerExecution.Chart.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.Chart.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.Chart.HTML.Enabled = vASJob.AdvHTML

        ' Gauge output uses the plain Gauge flag and the ctGauge suffix.
        vSchedulerExecution.Gauge.Enabled = vASJob.Gauge
        If vASJob.OverWrite = False Then
            vSchedulerExecution.Gauge.AddDateAfter = True
        End If
        vSchedulerExecution.Gauge.DateFormat = ctRptDateFormat
        vSchedulerExecution.Gauge.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctGauge
        vSchedulerExecution.Gauge.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.Gauge.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.Gauge.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.Gauge.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.Gauge.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.Gauge.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.Gauge.Text.Enabled = vASJob.AdvText
        vSchedulerExecution.Gauge.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.Gauge.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.Gauge.HTML.Enabled = vASJob.AdvHTML

        ' FinishedReport is the only section that also carries printer settings.
        vSchedulerExecution.FinishedReport.Enabled = vASJob.FinishedReport
        If vASJob.OverWrite = False Then
            vSchedulerExecution.FinishedReport.AddDateAfter = True
        End If
        vSchedulerExecution.FinishedReport.DateFormat = ctRptDateFormat
        vSchedulerExecution.FinishedReport.FileName = IO.Path.GetFileNameWithoutExtension(vASJob.FileName) & ctFinishedReport
        vSchedulerExecution.FinishedReport.ExportLocation = vASJob.ExportLocation
        vSchedulerExecution.FinishedReport.PDF.Enabled = vASJob.AdvPDF
        vSchedulerExecution.FinishedReport.CSV.Enabled = vASJob.AdvCSV
        vSchedulerExecution.FinishedReport.XLS.Enabled = vASJob.AdvXLS
        vSchedulerExecution.FinishedReport.XLSX.Enabled = vASJob.AdvXLSX
        vSchedulerExecution.FinishedReport.Image.Enabled = vASJob.AdvPNG
        vSchedulerExecution.FinishedReport.Text.Enabled = vASJob.AdvText
        vSchedulerExecution.FinishedReport.Text.Options.Separator = vASJob.Delimiter
        vSchedulerExecution.FinishedReport.RTF.Enabled = vASJob.AdvRTF
        vSchedulerExecution.FinishedReport.HTML.Enabled = vASJob.AdvHTML
        'Printer options
        vSchedulerExecution.FinishedReport.Printer = vASJob.AdvPrinter
        ' Print settings are assigned only to the finished report, so other sections never print.
        vSchedulerExecution.FinishedReport.EnablePrint = vASJob.AdvPrint

        ' Parameters are cloned so that values written onto the execution below leave the view's
        ' own parameter definitions unchanged.
        For Each vParameter As ViewParameter In vView.LegacyInfoView.Parameters
            vSchedulerExecution.Parameters.Add(vParameter.Clone())
        Next

        For Each vParameter As String In vASJob.LegacyParameters
            ' Each entry is split on "||" with empty pieces dropped. The first piece is ignored,
            ' the second is the name and the third the value. For example, "P||Region||West" sets
            ' Region to "West", while "P||Region" or "P||Region||" set Region to an empty string.
            Dim vParameterArr() As String = vParameter.Split(New String() {"||"}, System.StringSplitOptions.RemoveEmptyEntries)
            ' Any piece count other than 2 or 3 leaves the name empty, so such an entry can only
            ' match a parameter whose name is empty.
            Dim vParamName As String = ""
            Dim vParamValue As String = ""
            Select Case vParameterArr.Count
                Case 2
                    vParamName = vParameterArr(1)
                Case 3
                    vParamName = vParameterArr(1)
                    vParamValue = vParameterArr(2)
            End Select
            For Each vParam As ViewParameter In vSchedulerExecution.Parameters
                ' The match is case-insensitive under Option Compare Text, and only the first
                ' parameter with that name receives the value.
                If vParam.Name = vParamName Then
                    vParam.Value = vParamValue
                    Exit For
                End If
            Next
        Next

        'Additional data to further identify the AS user
        vSchedulerExecution.WRType = ctAutoScheduler
        ' Overwrites the file-based JobName set earlier; this queue constant is what SSJobName
        ' copies below.
        vSchedulerExecution.JobName = ctVDMASQueue
        vSchedulerExecution.View = vASJob.FileName
        vSchedulerExecution.WRUser = UserData.UserName
        vSchedulerExecution.WRSessionID = UserData.SessionId
        ' WRExportType is set only in live-execution mode and otherwise keeps its default.
        If UserData.VDMMode = ctLiveExecution Then vSchedulerExecution.WRExportType = ctLiveExecution

        ' The execution is attached to the view before queuing, so the view registered above owns
        ' it.
        vView.Executions.Add(vSchedulerExecution)

        Dim vASQueueJob As New ASQueueJob
        vASQueueJob.Job = vSchedulerExecution
        ' SSJobName copies the current JobName, which at this point is always ctVDMASQueue.
        vASQueueJob.Job.SSJobName = vSchedulerExecution.JobName

        ' The job goes onto the queue of the form held in UserData.VDMMainForm rather than onto
        ' this instance's queue.
        UserData.VDMMainForm.SchedulerQueue.Jobs.Add(vASQueueJob)
        ' Each queued job counts once as an added execution and once as a web API use.
        UserData.VDMUsage.ExecutionsAdded += 1
        UserData.VDMUsage.WebAPI += 1
    End Sub


End Class
End Namespace
