' Exports a scheduled report's grid to XLSX and refreshes an XtraReport's data and parameters.
' Export writes the grid only when the export settings held in the ASDetails field allow it. Each
' RefreshData overload picks tables by the report's FinishedReportDatatable value, gathers them
' into a new DataSet for RefreshReportData, then copies view parameter values onto the report's
' parameters. The first overload reads tables and parameters from ReportViewer and CurrentReport;
' the second reads tables from a supplied DataSet and parameters from the list field. Option
' Compare Text makes every = and Select Case string test below case-insensitive.
Option Compare Text

Imports PELLANIA.Classes
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Export
Imports DevExpress.XtraReports.UI
Imports Newtonsoft.Json
Imports PELLANIA
Imports System.Net.Http
Imports DevExpress.XtraSpreadsheet.Commands
Imports NAudio.Wave
Imports System.Text
Imports System.Runtime.ExceptionServices
Imports DevExpress.XtraBars.Docking2010.Views.WindowsUI
Imports DevExpress.DataProcessing
Imports DevExpress.Utils.CommonDialogs.Internal
Imports CrystalDecisions.CrystalReports.Engine
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo

Namespace PELLANIA
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Export settings read by Export; this must be assigned before Export runs, since Export reads
    ''' its Enabled property before anything else.
    ''' </summary>
    Private c7369f92efb07413bc02e6882b134e208 As ASDetails
    ''' <summary>
    ''' View parameters that the second RefreshData overload copies onto the report; it must be
    ''' assigned before that overload runs.
    ''' </summary>
    Private c04332c4a8fa855f43f09f29549eb8b2f As List(Of ViewParameter)

    ''' <summary>
    ''' Writes a file only when both the outer Enabled flag and XLSX.Enabled are true. The path
    ''' comes from CreateFileName, built from the file name, location, date placement flags, date
    ''' format and date value in the settings.
    ''' </summary>
    Public Sub Export(TemplateOption As String)
        Try
            If c7369f92efb07413bc02e6882b134e208.Enabled Then
                If c7369f92efb07413bc02e6882b134e208.XLSX.Enabled Then
                    ' The cast to ColumnView gives access to the ExportToXlsx overload that takes
                    ' the stored XLSX options.
                    DirectCast(ReportViewer.DvgReportResultsColumnView, DevExpress.XtraGrid.Views.Base.ColumnView).ExportToXlsx(CreateFileName(c7369f92efb07413bc02e6882b134e208.FileName, c7369f92efb07413bc02e6882b134e208.ExportLocation, c7369f92efb07413bc02e6882b134e208.AddDateBefore, c7369f92efb07413bc02e6882b134e208.AddDateAfter, c7369f92efb07413bc02e6882b134e208.DateFormat, Boundaries.GetString(219209), c7369f92efb07413bc02e6882b134e208.DateValue), c7369f92efb07413bc02e6882b134e208.XLSX.Options)
                End If
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace intact, so callers see
            ' where the export failed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the data from the viewer's bound tables. Failures here are held in refreshError so
    ''' the parameter copy below still runs.
    ''' </summary>
    Public Sub RefreshData(UpdateList As Boolean, IsVoVDataSet As Boolean, Report As DevExpress.XtraReports.UI.XtraReport, CurrentReport As ViewInfo)
        Dim refreshError As Exception = Nothing
        Try
            ' When no branch matches, including the branch below whose body is empty,
            ' RefreshReportData is not called and only parameters are copied.
            If CurrentReport.FinishedReportDatatable = Boundaries.GetString(18175) Then
                'Get all data, unless we are sending out different datatables...
                Dim temp As DataTable = ReportViewer.ResultBinding.BindingTableFiltered.Copy
                ' The table is a copy because a DataTable can belong to only one DataSet. Adding
                ' the viewer's own table could throw and would detach it from its binding.
                temp.TableName = Boundaries.GetString(18175)
                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)

                ' VB's Or does not short-circuit, so VoVSettings is read even when IsVoVDataSet is
                ' False. Example: IsVoVDataSet True, UnionAll False and no ReportTables takes the
                ' Else path and copies each VoV table.
                If Not IsVoVDataSet = True Or CurrentReport.VoVSettings.UnionAll = True Or (IsVoVDataSet = True AndAlso CurrentReport.ReportTables.Count > 0) Then
                    ds.Tables.Add(temp)
                Else
                    For i = 0 To ReportViewer.VoVDataSet.Tables.Count - 1
                        ' Each VoV table is copied so the originals stay in VoVDataSet.
                        ds.Tables.Add(ReportViewer.VoVDataSet.Tables(i).Copy)
                    Next
                End If
                RefreshReportData(ds, Boundaries.GetString(18175), Report, CurrentReport)

            ElseIf CurrentReport.FinishedReportDatatable = Boundaries.GetString(14735) Then
                ' Same selection as the branch above, but using the detail table under its own
                ' name.
                Dim temp2 As DataTable = ReportViewer.DetailTable.Copy
                temp2.TableName = Boundaries.GetString(14735)
                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)

                If Not IsVoVDataSet = True Or CurrentReport.VoVSettings.UnionAll = True Or (IsVoVDataSet = True AndAlso CurrentReport.ReportTables.Count > 0) Then
                    ds.Tables.Add(temp2)
                Else
                    For i = 0 To ReportViewer.VoVDataSet.Tables.Count - 1
                        ds.Tables.Add(ReportViewer.VoVDataSet.Tables(i).Copy)
                    Next
                End If
                RefreshReportData(ds, Boundaries.GetString(14735), Report, CurrentReport)

            ElseIf CurrentReport.FinishedReportDatatable = Boundaries.GetString(77373) Then

                ' Both tables get the names the first two branches use, so a report bound to
                ' either name finds its table.
                Dim tempBinding As DataTable = ReportViewer.ResultBinding.BindingTableFiltered.Copy
                tempBinding.TableName = Boundaries.GetString(18175)
                Dim temp2 As DataTable = ReportViewer.DetailTable.Copy
                temp2.TableName = Boundaries.GetString(14735)
                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)

                ' Unlike the branches above, ReportTables is not part of this test. VoV data
                ' without union always takes the VoV tables, and the filtered table is appended
                ' only when ReportTables is not empty.
                If Not IsVoVDataSet = True Or CurrentReport.VoVSettings.UnionAll = True Then
                    If ReportViewer.QueryInfo.MultiQuery = True Then
                        ' With multiple queries, every table of MultiQueryDS is copied under its
                        ' own name, and the two renamed copies above are not added.
                        For i = 0 To ReportViewer.QueryInfo.MultiQueryDS.Tables.Count - 1
                            ds.Tables.Add(ReportViewer.QueryInfo.MultiQueryDS.Tables(i).Copy)
                        Next
                    Else
                        ds.Tables.Add(tempBinding)
                        ds.Tables.Add(temp2)
                    End If
                Else
                    For i = 0 To ReportViewer.VoVDataSet.Tables.Count - 1
                        ds.Tables.Add(ReportViewer.VoVDataSet.Tables(i).Copy)
                    Next
                    'check for filtered
                    If CurrentReport.ReportTables.Count > 0 Then
                        Dim temp As DataTable = ReportViewer.ResultBinding.BindingTableFiltered.Copy
                        ' A DataSet rejects two tables with the same name, so this name must
                        ' differ from every VoV table already added.
                        temp.TableName = Boundaries.GetString(101588)
                        ds.Tables.Add(temp)
                    End If
                End If
                RefreshReportData(ds, Boundaries.GetString(77373), Report, CurrentReport)

            ElseIf CurrentReport.FinishedReportDatatable = Boundaries.GetString(18050) Then

            End If

        Catch ex As Exception
            refreshError = ex
        End Try
        ' This block is kept apart from the data refresh so that parameters are still copied when
        ' building the data set fails; that failure is raised once the parameters are copied. A
        ' value that will not convert to Date is skipped and raised after the loop.
        Try
            ' For each report parameter, the view parameters are scanned until the first match;
            ' Exit For ends that scan. Report parameters with no match keep their existing value.
            For i = 0 To Report.Parameters.Count - 1
                For j = 0 To CurrentReport.Parameters.Count - 1
                    Dim vp As ViewParameter = CurrentReport.Parameters(j)
                    ' And does not short-circuit, so CheckFRVersion is evaluated on every inner
                    ' pass. A blank Description is filled on the first pass, which sends this
                    ' parameter down the name-mapping path.
                    If Report.Parameters(i).Description = "" And My.Forms.PELLANIAMain.CheckFRVersion Then
                        Report.Parameters(i).Description = Boundaries.GetString(83615)
                    End If
                    If Report.Parameters(i).Description = Boundaries.GetString(83615) Then
                        ' The view name has one token removed and another replaced, and the report
                        ' name has a token removed. The two are matched only after both edits.
                        Dim temp As String = vp.Name.Replace(Boundaries.GetString(14732), "")
                        temp = temp.Replace(Boundaries.GetString(8724), Boundaries.GetString(12252))
                        If temp = Report.Parameters(i).Name.Replace(Boundaries.GetString(83568), "") Then
                            ' For the first three type names, ObjectIdentifier is removed from the
                            ' value; every other type copies the value unchanged. The guard also
                            ' skips Nothing, because VB treats Nothing as equal to "", and
                            ' String.Replace throws on an empty search string.
                            Select Case vp.DataType
                                Case Boundaries.GetString(83606)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(83673)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(2865)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(38255)
                                    Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(83686)
                                    Report.Parameters(i).Value = vp.Value
                                Case Else
                                    Report.Parameters(i).Value = vp.Value
                            End Select
                            Exit For
                        End If
                    Else
                        ' Without the marker Description, names must match directly, though Option
                        ' Compare Text ignores case.
                        If vp.Name = Report.Parameters(i).Name Then
                            If vp.DataType = Boundaries.GetString(2865) Then
                                ' Visual Basic converts the string to Date using the current
                                ' culture. Text that does not parse leaves this parameter unset and
                                ' is raised after the remaining parameters are copied.
                                Try
                                    Dim tempDate As Date = vp.Value.Replace(Boundaries.GetString(14636), "")
                                    Report.Parameters(i).Value = tempDate
                                Catch ex As InvalidCastException
                                    ' Only the first error is kept, so a failure from the data
                                    ' block takes precedence over a date failure.
                                    If refreshError Is Nothing Then refreshError = ex
                                End Try
                            Else
                                Report.Parameters(i).Value = vp.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any exception other than the date cast leaves here at once, before a held
            ' refreshError is raised.
            Throw
        End Try
        ' ExceptionDispatchInfo rethrows the held exception with its original stack trace rather
        ' than starting a new one here.
        If refreshError IsNot Nothing Then ExceptionDispatchInfo.Capture(refreshError).Throw()

    End Sub

    ''' <summary>
    ''' Reads tables by position from Datasource: table 0 as binding data and table 1 as detail
    ''' data. Parameters come from the list field, not CurrentReport.Parameters.
    ''' </summary>
    Public Sub RefreshData(CurrentReport As ViewInfo, Datasource As DataSet, Report As DevExpress.XtraReports.UI.XtraReport)
        Dim refreshError As Exception = Nothing
        Try

            If CurrentReport.FinishedReportDatatable = Boundaries.GetString(18175) Then
                'Get all data, unless we are sending out different datatables...
                Dim temp As DataTable = Datasource.Tables(0).Copy
                temp.TableName = Boundaries.GetString(18175)
                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)
                ' VoV data without union copies every source table only when VoVOption matches;
                ' otherwise it keeps the single renamed copy.
                If Not CurrentReport.IsVoV = True Or CurrentReport.VoVSettings.UnionAll = True Then
                    ds.Tables.Add(temp)
                Else
                    If CurrentReport.VoVOption = Boundaries.GetString(83914) Then
                        For i = 0 To Datasource.Tables.Count - 1
                            ds.Tables.Add(Datasource.Tables(i).Copy)
                        Next
                    Else
                        ds.Tables.Add(temp)
                    End If
                End If
                RefreshReportData(ds, Boundaries.GetString(18175), Report, CurrentReport)

            ElseIf CurrentReport.FinishedReportDatatable = Boundaries.GetString(14735) Then

                ' This branch needs at least two tables; with only one, Tables(1) throws and the
                ' error is held until parameters are copied.
                Dim temp2 As DataTable = Datasource.Tables(1).Copy
                temp2.TableName = Boundaries.GetString(14735)
                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)
                If Not CurrentReport.IsVoV = True Or CurrentReport.VoVSettings.UnionAll = True Then
                    ds.Tables.Add(temp2)
                Else
                    If CurrentReport.VoVOption = Boundaries.GetString(83914) Then
                        For i = 0 To Datasource.Tables.Count - 1
                            ds.Tables.Add(Datasource.Tables(i).Copy)
                        Next
                    Else
                        ds.Tables.Add(temp2)
                    End If
                End If
                RefreshReportData(ds, Boundaries.GetString(14735), Report, CurrentReport)

            ElseIf CurrentReport.FinishedReportDatatable = Boundaries.GetString(77373) Then
                Dim tempBinding As DataTable = Datasource.Tables(0).Copy
                tempBinding.TableName = Boundaries.GetString(18175)

                ' An empty placeholder lets this branch work when Datasource has a single table.
                ' Example: with one table, ds gets the copy of table 0 plus this empty detail
                ' table.
                Dim temp2 As New DataTable
                temp2.TableName = Boundaries.GetString(14735)

                If Datasource.Tables.Count > 1 Then temp2 = Datasource.Tables(1).Copy
                ' Renamed again because Copy keeps the source table's name.
                temp2.TableName = Boundaries.GetString(14735)

                Dim ds As New DataSet
                ds.DataSetName = Boundaries.GetString(83377)

                ' Any of the three conditions keeps just the two renamed tables. Otherwise every
                ' source table is copied under its own name.
                If Not CurrentReport.IsVoV = True Or CurrentReport.VoVSettings.UnionAll = True Or CurrentReport.VoVOption = Boundaries.GetString(28664) Then
                    ds.Tables.Add(tempBinding)
                    ds.Tables.Add(temp2)
                Else
                    For i = 0 To Datasource.Tables.Count - 1
                        ds.Tables.Add(Datasource.Tables(i).Copy)
                    Next
                End If
                RefreshReportData(ds, Boundaries.GetString(77373), Report, CurrentReport)
            End If

        Catch ex As Exception
            refreshError = ex
        End Try
        Try
            For i = 0 To Report.Parameters.Count - 1

                ' Same matching rules as the first overload. If the list field is Nothing, this
                ' loop throws and the error is rethrown below, ahead of any held data error.
                For j = 0 To c04332c4a8fa855f43f09f29549eb8b2f.Count - 1
                    Dim vp As ViewParameter = c04332c4a8fa855f43f09f29549eb8b2f(j)
                    If Report.Parameters(i).Description = "" And My.Forms.PELLANIAMain.CheckFRVersion Then
                        Report.Parameters(i).Description = Boundaries.GetString(83615)
                    End If
                    If Report.Parameters(i).Description = Boundaries.GetString(83615) Then
                        Dim temp As String = vp.Name.Replace(Boundaries.GetString(14732), "")
                        temp = temp.Replace(Boundaries.GetString(8724), Boundaries.GetString(12252))
                        If temp = Report.Parameters(i).Name.Replace(Boundaries.GetString(83568), "") Then
                            Select Case vp.DataType
                                Case Boundaries.GetString(83606)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(83673)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(2865)
                                    If Not vp.ObjectIdentifier = "" Then Report.Parameters(i).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(38255)
                                    Report.Parameters(i).Value = vp.Value
                                Case Boundaries.GetString(83686)
                                    Report.Parameters(i).Value = vp.Value
                                Case Else
                                    Report.Parameters(i).Value = vp.Value
                            End Select
                            Exit For
                        End If
                    Else
                        If vp.Name = Report.Parameters(i).Name Then
                            If vp.DataType = Boundaries.GetString(2865) Then
                                Try
                                    ' Same conversion as in the first overload. The current
                                    ' culture parses the text after a token is stripped, and a
                                    ' failure leaves this parameter unset.
                                    Dim tempDate As Date = vp.Value.Replace(Boundaries.GetString(14636), "")
                                    Report.Parameters(i).Value = tempDate
                                Catch ex As InvalidCastException
                                    If refreshError Is Nothing Then refreshError = ex
                                End Try
                            Else
                                Report.Parameters(i).Value = vp.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            Throw
        End Try
        If refreshError IsNot Nothing Then ExceptionDispatchInfo.Capture(refreshError).Throw()
    End Sub
End Class
End Namespace
