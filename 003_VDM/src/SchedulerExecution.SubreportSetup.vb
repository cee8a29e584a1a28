' Option Compare Text makes every = and <> string test and every Select Case in this file
' case-insensitive. SetSR fills an XRSubreport control with an XtraReport. It finds the link entry
' whose SubReport equals the control's name, then loads the layout of the sub report that the
' link's Report names. It binds that report's calculated fields, bands, charts, pivot grids and
' cross tabs to SubReportDataset, in a pattern chosen by type. UpdateReportParameterValues then
' copies values from the class-level Parameters collection into the report's parameters. Only
' after that is the report assigned as the control's ReportSource.
Option Compare Text

Imports DevExpress.Utils.Extensions
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.XtraRichEdit.Model
Imports FinishedReporting
Imports System.Xml.Serialization
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports System.Net.Mail


Partial Public Class SchedulerExecution

    Private Sub SetSR(Report As XRSubreport, type As String, CurrentReport As ViewInfo, SubReportDataset As DataSet, Components As Object)

        ' If no layout is loaded below, this empty report is the one shown in the subreport.
        Dim subReport As XtraReport = New XtraReport
        ' With no matching link, sLink stays this newly created SubReportLink.
        Dim sLink As SubReportLink = New SubReportLink
        ' To get Report Layout from FR/FUS
        For x = 0 To CurrentReport.SubReportLinks.Count - 1
            ' The first link whose SubReport equals the control name, ignoring case, is used.
            If CurrentReport.SubReportLinks(x).SubReport = Report.Name Then
                sLink = CurrentReport.SubReportLinks(x)
                Exit For
            End If
        Next


        ' There is no Exit For, so the last matching sub report with content wins. The check on
        ' Report.Name compared with sLink.SubReport does not depend on r.
        For r = 0 To CurrentReport.SubReports.Count - 1
            If Report.Name = sLink.SubReport And CurrentReport.SubReports(r).Name = sLink.Report Then
                ' A sub report whose Report has no elements is skipped, leaving subReport empty.
                If CurrentReport.SubReports(r).Report.Count > 0 Then
                    subReport = ReportLayoutLoader.LoadReportXtraReport(CurrentReport.SubReports(r).Report)
                End If
            End If
        Next

        '调用calcluate 的函数，把subreprt的数据源也放在里边，以前只是用了主表的数据源，现在又排除列表定义的用到列表作为数据源，具体是yBand.DataSource = dsView.Tables(m.DataMember)
        '以下的为绑定calculatefieldsource
        For a = 0 To subReport.CalculatedFields.Count - 1
            ' Every calculated field gets the whole dataset in every branch, including when type
            ' matches no Case.
            subReport.CalculatedFields(a).DataSource = SubReportDataset
        Next


        ' Any other type value skips all binding below, so the loaded layout's own data settings
        ' stay as they are.
        Select Case type
            Case "Details"
                subReport.DataSource = SubReportDataset
                ' DataMember takes the type string itself. For example, "Details" binds the report
                ' to the dataset's table named "Details".
                subReport.DataMember = type

                For q = 0 To subReport.Bands.Count - 1
                    If (TypeOf subReport.Bands(q) Is DetailReportBand) Then
                        Dim Mband As DetailReportBand = CType(subReport.Bands(q), DetailReportBand)
                        ' A failure binding one detail band is swallowed, and the loop goes on to
                        ' the band's controls.
                        Try
                            Mband.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If
                    ' In this branch only the band's direct controls are inspected. Controls
                    ' nested inside containers are not reached.
                    For j = 0 To subReport.Bands(q).Controls.Count - 1
                        If (TypeOf subReport.Bands(q).Controls(j) Is XRChart) Then
                            Try
                                '需要绑定chart的数据源，控件的数据源，以及控件下面的series的数据源
                                Dim pchart As XRChart = CType(subReport.Bands(q).Controls(j), XRChart)
                                ' The chart and each of its series are bound to the whole dataset.
                                ' An exception skips the remaining series of that chart only.
                                pchart.DataSource = SubReportDataset
                                For z = 0 To pchart.Series.Count - 1
                                    pchart.Series(z).DataSource = SubReportDataset
                                Next
                            Catch ex As Exception
                            End Try

                        End If
                        '再添加绑定pivot的数据，不过也得用y那层的，因为只有控件下面有pivot，band下面没有

                        If (TypeOf subReport.Bands(q).Controls(j) Is XRPivotGrid) Then
                            Dim pivotGrid As XRPivotGrid = CType(subReport.Bands(q).Controls(j), XRPivotGrid)
                            pivotGrid.DataSource = SubReportDataset
                            ' The pivot member is fixed to "Details", matching the report's
                            ' DataMember in this branch.
                            pivotGrid.DataMember = "Details"
                        End If
                        If (TypeOf subReport.Bands(q).Controls(j) Is XRCrossTab) Then
                            Dim crossTab As XRCrossTab = CType(subReport.Bands(q).Controls(j), XRCrossTab)
                            crossTab.DataSource = SubReportDataset
                            crossTab.DataMember = "Details"
                        End If
                    Next

                Next
            Case "Summary"
                '绑定数据源，被削成函数
                subReport.DataSource = SubReportDataset
                ' Same as the Details branch, but the report, pivot grids and cross tabs use the
                ' "Summary" table.
                subReport.DataMember = type

                For q = 0 To subReport.Bands.Count - 1
                    If (TypeOf subReport.Bands(q) Is DetailReportBand) Then
                        Dim Mband As DetailReportBand = CType(subReport.Bands(q), DetailReportBand)
                        Try
                            Mband.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If
                    For j = 0 To subReport.Bands(q).Controls.Count - 1
                        If (TypeOf subReport.Bands(q).Controls(j) Is XRChart) Then
                            Try
                                '需要绑定chart的数据源，控件的数据源，以及控件下面的series的数据源
                                Dim pchart As XRChart = CType(subReport.Bands(q).Controls(j), XRChart)
                                pchart.DataSource = SubReportDataset
                                For z = 0 To pchart.Series.Count - 1
                                    pchart.Series(z).DataSource = SubReportDataset
                                Next
                            Catch ex As Exception
                            End Try

                        End If
                        '再添加绑定pivot的数据，不过也得用y那层的，因为只有控件下面有pivot，band下面没有

                        If (TypeOf subReport.Bands(q).Controls(j) Is XRPivotGrid) Then
                            Dim pivotGrid As XRPivotGrid = CType(subReport.Bands(q).Controls(j), XRPivotGrid)
                            pivotGrid.DataSource = SubReportDataset
                            pivotGrid.DataMember = "Summary"
                        End If
                        If (TypeOf subReport.Bands(q).Controls(j) Is XRCrossTab) Then
                            Dim crossTab As XRCrossTab = CType(subReport.Bands(q).Controls(j), XRCrossTab)
                            crossTab.DataSource = SubReportDataset
                            crossTab.DataMember = "Summary"
                        End If
                    Next

                Next
            Case "Multi"
                ' The report itself gets no data source, so only detail bands and nested controls
                ' carry data.
                subReport.DataSource = Nothing
                For q = 0 To subReport.Bands.Count - 1
                    If (TypeOf subReport.Bands(q) Is DetailReportBand) Then
                        Dim Mband As DetailReportBand = CType(subReport.Bands(q), DetailReportBand)
                        Try
                            Mband.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If
                    ' Unlike the other branches, this branch looks one level deeper, at the
                    ' children of each band control. Charts, pivots and cross tabs placed directly
                    ' on a band are not bound here.
                    For j = 0 To subReport.Bands(q).Controls.Count - 1
                        For x1 = 0 To subReport.Bands(q).Controls(j).Controls.Count - 1
                            If (TypeOf subReport.Bands(q).Controls(j).Controls(x1) Is XRChart) Then
                                Try
                                    '需要绑定chart的数据源，控件的数据源，以及控件下面的series的数据源
                                    Dim pchart As XRChart = CType(subReport.Bands(q).Controls(j).Controls(x1), XRChart)
                                    pchart.DataSource = SubReportDataset
                                    For z = 0 To pchart.Series.Count - 1
                                        pchart.Series(z).DataSource = SubReportDataset
                                    Next
                                Catch ex As Exception
                                End Try

                            End If
                            '再添加绑定pivot的数据，不过也得用y那层的，因为只有控件下面有pivot，band下面没有

                            If (TypeOf subReport.Bands(q).Controls(j).Controls(x1) Is XRPivotGrid) Then
                                Dim pivotGrid As XRPivotGrid = CType(subReport.Bands(q).Controls(j).Controls(x1), XRPivotGrid)

                                pivotGrid.DataSource = SubReportDataset
                                ' Each pivot grid gets its member from GetDataMember, looked up by
                                ' the grid's name under "Pivot" in Components.
                                pivotGrid.DataMember = GetDataMember(Components, "Pivot", pivotGrid.Name)
                            End If
                            If (TypeOf subReport.Bands(q).Controls(j).Controls(x1) Is XRCrossTab) Then
                                Dim crossTab As XRCrossTab = CType(subReport.Bands(q).Controls(j).Controls(x1), XRCrossTab)
                                ' Cross tabs get the dataset but no DataMember in this branch.
                                crossTab.DataSource = SubReportDataset
                            End If
                        Next
                    Next

                Next
        End Select
        ' Parameter values are set before the report is handed to the control.
        UpdateReportParameterValues(subReport)
        Report.ReportSource = subReport
    End Sub


    '更新subreport里面的值已有的parameter的值，不改变可能是数量。
    Private Sub UpdateReportParameterValues(Report As XtraReport)

        ' A single failure, such as an unparsable date or a Nothing Parameters, silently stops
        ' all remaining parameter updates. Parameters already set keep their values.
        Try
            ' Each report parameter is matched against the class-level Parameters collection, and
            ' the first match found sets its value.
            For i = 0 To Report.Parameters.Count - 1
                For j = 0 To Parameters.Count - 1
                    Dim Par As ViewParameter = Parameters.Item(j)
                    ' A parameter with no description is treated as view-level only when
                    ' CheckFRVersion returns True. Because this runs inside the inner loop, an
                    ' empty Parameters never tags it.
                    If Report.Parameters.Item(i).Description = "" And My.Forms.VDMMain.CheckFRVersion() Then
                        Report.Parameters.Item(i).Description = "View Level Parameter"
                    End If
                    If Report.Parameters.Item(i).Description = "View Level Parameter" Then
                        ' Names are compared after normalising both sides. For example, "Start
                        ' Date?" becomes "Start_Date", and "ViewParameter_Start_Date" also becomes
                        ' "Start_Date", so the two match, ignoring case.
                        If Par.Name.Replace("?", "").Replace(" ", "_") <> Report.Parameters.Item(i).Name.Replace("ViewParameter_", "") Then Continue For
                        ' Data type names match ignoring case. Any unlisted type falls to Case
                        ' Else, which assigns the raw value.
                        Select Case Par.DataType
                            Case "None"
                                ' When an ObjectIdentifier is present, every occurrence of it is
                                ' removed from the value before it is assigned.
                                If Par.ObjectIdentifier <> "" Then
                                    Report.Parameters.Item(i).Value = Par.Value.Replace(Par.ObjectIdentifier, "")
                                Else
                                    Report.Parameters.Item(i).Value = Par.Value
                                End If

                            Case "String"
                                If Par.ObjectIdentifier <> "" Then
                                    Report.Parameters.Item(i).Value = Par.Value.Replace(Par.ObjectIdentifier, "")
                                Else
                                    Report.Parameters.Item(i).Value = Par.Value
                                End If
                            Case "DateTime"
                                If Par.ObjectIdentifier <> "" Then
                                    Report.Parameters.Item(i).Value = Par.Value.Replace(Par.ObjectIdentifier, "")
                                Else
                                    Report.Parameters.Item(i).Value = Par.Value
                                End If
                            Case "Decimal"
                                ' Decimal and Integer values are assigned as they stand, with no
                                ' parsing here.
                                Report.Parameters.Item(i).Value = Par.Value
                            Case "Integer"
                                Report.Parameters.Item(i).Value = Par.Value
                            Case Else
                                Report.Parameters.Item(i).Value = Par.Value
                        End Select
                        ' Once matched, the remaining view parameters are not checked for this
                        ' report parameter.
                        Exit For
                    Else
                        ' Parameters not tagged as view level need an exact name match, ignoring
                        ' case, with no "?", space or prefix rewriting.
                        If Par.Name = Report.Parameters.Item(i).Name Then
                            If Par.DataType = "DateTime" Then
                                ' Single quotes are stripped before the value is parsed using the
                                ' current culture. A value it cannot parse keeps the parameter's
                                ' old value, and the update goes on.
                                Dim d As Date
                                If Date.TryParse(Par.Value.Replace("'", ""), d) Then Report.Parameters.Item(i).Value = d
                                Exit For
                            Else
                                ' Values of any type other than DateTime are assigned as they are.
                                Report.Parameters.Item(i).Value = Par.Value
                                Exit For
                            End If

                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try

    End Sub

End Class
