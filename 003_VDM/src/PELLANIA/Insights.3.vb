' Builds print-preview content inside a host control from saved layouts: a chart read from a
' stream, a report, or a dashboard. The report and dashboard paths write their layout parts line
' by line to a temporary file in the app data folder, named with ErrNum, then load the layout from
' that file and delete it. The report path then resolves reserved words in parameters, fills named
' date controls, refreshes data through the scheduler and builds the document in a DocumentViewer
' tied to the ribbon controller. Each entry point acts only when its flag is true, and logs
' progress and errors through InsightsTabInfo with numeric codes.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting.Preview

Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Declared as Object, so every Controls.Add call on it is late-bound and resolved at run time.
    ''' </summary>
    Private PreviewHost As Object
    ''' <summary>
    ''' Once a viewer is assigned to it, the print-preview ribbon commands act on that viewer.
    ''' </summary>
    Friend WithEvents DocumentViewerRibbonController1 As DevExpress.XtraPrinting.Preview.DocumentViewerRibbonController
    Friend WithEvents PrintPreviewStaticItem1 As DevExpress.XtraPrinting.Preview.PrintPreviewStaticItem

    Private Sub LoadChartPaneFromStream(chckDevExpressEmail As Boolean, InsightStream As MemoryStream, ByVal cDS As DataSet)
        Try
            If chckDevExpressEmail Then

                InsightsTabInfo(ErrNum, "", "Inside LoadChartPaneFromStream : ", False, "", "New", 9010, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))
                Dim chartView As New ChartControl()
                ' The saved chart layout is applied first, and the dataset is bound after it.
                chartView.LoadFromStream(InsightStream)
                chartView.Dock = DockStyle.Fill
                chartView.DataSource = cDS
                PreviewHost.Controls.Add(chartView)
                ' Only the chart path shows the print-preview button; the report and dashboard
                ' paths hide it.
                BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

            Else
            End If

        Catch ex As Exception
            InsightsTabInfo(ErrNum, "", "An error has occured: " & ex.Message, False, "", "Error", 9013, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Walks a report control tree recursively and fills every XRPageInfo or XRLabel whose name is
    ''' in DateLabels; under Option Compare Text the name match ignores case.
    ''' </summary>
    Private Sub SetDateLabelValuesDashboard(DateLabels As String(), InsightControls As XRControlCollection, pane As InsightsPane)
        For Each InsightControl As Object In InsightControls
            If TypeOf InsightControl Is XRPageInfo Or TypeOf InsightControl Is XRLabel Then
                For Each DateField As String In DateLabels
                    If InsightControl.Name = DateField Then
                        If TypeOf InsightControl Is XRPageInfo Then
                            ' String.Replace is case-sensitive, so only D and Y are lowered: a
                            ' DataFile of "DD/MM/YYYY" gives "{0:dd/MM/yyyy}", and M stays as
                            ' month.
                            CType(InsightControl, XRPageInfo).TextFormatString = "{0:" & pane.DataFile.Replace("D", "d").Replace("Y", "y") & "}"
                        ElseIf TypeOf InsightControl Is XRLabel Then
                            CType(InsightControl, XRLabel).Text = pane.DataFile
                        End If
                        ' A control has only one name, so the search stops at the first match.
                        Exit For
                    End If
                Next
            Else
                ' Controls of any other type are searched for nested matches through a late-bound
                ' Controls call.
                If InsightControl.Controls.Count > 0 Then
                    SetDateLabelValuesDashboard(DateLabels, CType(InsightControl.Controls, XRControlCollection), pane)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the report preview, which the ribbon page and the static item expose in place of the
    ''' plain preview button.
    ''' </summary>
    Private Sub PrintpreciewExportSelectedFile(pane As InsightsPane, chckDevExpressEmail As Boolean, InsightParts As ArrayList, ByVal cDS As DataSet, ByVal ScheduleView As ViewInfo, clsScheduler As SchedulerExecution)
        Try
            If chckDevExpressEmail Then

                BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

                RibbonPage2.Visible = True
                PrintPreviewStaticItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Always

                InsightsTabInfo(ErrNum, "", "Inside PrintpreciewExportSelectedFile : ", False, "", "New", 9004, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))

                ' Each part becomes one line of the file, and the writer is closed before the
                ' layout is read back. LoadDataPaneFromDb builds the same path, so both share a
                ' name for a given ErrNum.
                Dim sw As New StreamWriter(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")
                For counter As Integer = 0 To InsightParts.Count - 1
                    sw.WriteLine(InsightParts(counter))
                Next
                sw.Close()
                Dim reportData As New DevExpress.XtraReports.UI.XtraReport
                ' The file is read as an XML report layout whatever its extension.
                reportData.LoadLayoutFromXml(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")
                Kill(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")

                ' The scheduler's parameters are copied onto the view before reserved words are
                ' looked for in them.
                ScheduleView.Parameters = clsScheduler.Parameters
                Dim regexParam As New PELLANIAOptions()
                ' For each parameter, the reserved-word patterns are tried in order, ignoring
                ' case; the first pattern that matches is passed to ReturnDateFilter, and the
                ' remaining patterns are skipped.
                For param As Integer = 0 To ScheduleView.Parameters.Count - 1
                    For Item As Integer = 0 To regexParam.ReservedWords.Count - 1
                        Dim MatchCode As Match = Regex.Match(ScheduleView.Parameters(param).Value, regexParam.ReservedWords(Item), RegexOptions.IgnoreCase)
                        If MatchCode.Success Then
                            Dim strDateFilter As String = ReturnDateFilter(regexParam.ReservedWords(Item), MatchCode.Value, ScheduleView.Parameters(param), ScheduleView.Parameters(param).Value, False)
                            Exit For
                        End If
                    Next
                Next

                ' In Visual Basic a Nothing string also equals "", so the date step runs only when
                ' names are set.
                If Not clsScheduler.InsightsDateLabel = "" Then
                    'Look for dates and assign the date value that was imported here.
                    For Each InsightControl As Object In reportData.Controls
                        ' The names are split on commas with no trimming, so "DateFrom, DateTo"
                        ' yields " DateTo" with a leading space. Only the children of each
                        ' top-level band are searched.
                        Me.SetDateLabelValuesDashboard(Split(clsScheduler.InsightsDateLabel, ","), InsightControl.Controls, pane)
                    Next
                End If

                ' RefreshData fills the report from cDS for this view before CreateDocument runs
                ' below.
                If ScheduleView.IsVoV Then
                    If ScheduleView.VoVOption = "Page" Then
                        clsScheduler.RefreshData(ScheduleView, cDS, reportData)
                    Else
                        clsScheduler.RefreshData(ScheduleView, cDS, reportData)
                    End If
                Else
                    clsScheduler.RefreshData(ScheduleView, cDS, reportData)
                End If

                ' The viewer is placed in the host and bound to the ribbon controller before the
                ' document is built.
                Dim contentForm As New DocumentViewer
                contentForm.Dock = DockStyle.Fill
                contentForm.DocumentSource = reportData
                PreviewHost.Controls.Add(contentForm)

                DocumentViewerRibbonController1.DocumentViewer = contentForm
                ' An exception while building the document removes the viewer again and is passed
                ' on, so the outer handler logs error 9015.
                Try

                    ' Codes 9005 and 9006 bracket document creation in the log, so a 9005 without
                    ' a 9006 marks a failure there.
                    InsightsTabInfo(ErrNum, "", "Printpreview Inside Load Data Pane Frym db Try: ", False, "", "New", 9005, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))
                    reportData.CreateDocument()
                    InsightsTabInfo(ErrNum, "", "Printpreview Inside Load Data Pane Frym db Try after document created: ", False, "", "New", 9006, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))

                Catch ex As Exception
                    PreviewHost.Controls.Remove(contentForm)
                    Throw
                End Try

            Else
            End If

        Catch ex As Exception
            InsightsTabInfo(ErrNum, "", "An error has occured: " & ex.Message, False, "", "Error", 9015, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Builds a dashboard viewer from layout parts, using the same temporary-file steps as the
    ''' report path.
    ''' </summary>
    Private Sub LoadDataPaneFromDb(chckDevExpressEmail As Boolean, InsightParts As ArrayList, ByVal cDS As DataSet, ByVal ScheduleView As ViewInfo)
        Try
            If chckDevExpressEmail Then

                BtnPrintPreview.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                InsightsTabInfo(ErrNum, "", "Printpreview Inside Load Data Pane Frym db: ", False, "", "New", 9007, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))

                Dim sw As New StreamWriter(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")
                For counter As Integer = 0 To InsightParts.Count - 1
                    sw.WriteLine(InsightParts(counter))
                Next
                sw.Close()

                Dim d As New DevExpress.DashboardCommon.Dashboard
                Dim dViewer As New DevExpress.DashboardWin.DashboardViewer
                dViewer.AllowPrintDashboardItems = True
                dViewer.AllowInspectAggregatedData = True
                dViewer.AllowInspectRawData = True
                dViewer.Dock = DockStyle.Fill
                ' Object data sources in the loaded dashboard are loaded in the LoadSafely mode.
                dViewer.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely

                ' The dashboard is read as XML from the file just written, and the file is deleted
                ' afterwards.
                d.LoadFromXml(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")
                Kill(AppFolders.AppData & "ExportDashboard-" & CStr(ErrNum) & ".json")

                ' v stays False unless the view is VoV and its option equals "Page"; under Option
                ' Compare Text, "page" also matches.
                Dim v As Boolean
                If ScheduleView.IsVoV Then
                    If ScheduleView.VoVOption = "Page" Then
                        v = True
                    End If
                End If

                ' The dashboard returned by PrintpreciewDasboardPage replaces the loaded one, so
                ' the viewer shows the prepared version.
                d = PrintpreciewDasboardPage(ScheduleView.IsVoV, v, d, cDS)

                InsightsTabInfo(ErrNum, "", "Printpreview Inside Load Data Pane Frym db DashPrint: ", False, "", "New", 9008, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))

                dViewer.Dashboard = d
                PreviewHost.Controls.Add(dViewer)

            Else
            End If

        Catch ex As Exception
            ' Failures anywhere in this path are logged with code 9014 and the viewer is not
            ' added.
            InsightsTabInfo(ErrNum, "", "An error has occured: " & ex.Message, False, "", "Error", 9014, PELLANIAOpt.ReturnConnection(PELLANIAOpt.SelectedConnection))
        End Try

    End Sub
End Class
End Namespace
