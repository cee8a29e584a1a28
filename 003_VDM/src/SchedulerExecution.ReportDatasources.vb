' Rebinds a finished DevExpress XtraReport and its charts, pivot grids, cross tabs, detail report
' bands, calculated fields, formatting rules and subreports to a supplied DataSet, choosing data
' members by report type. It first records each data-bound component's designed DataMember into a
' list of ComponentInfo entries. It then clears the report's own DataSource and hands every
' subreport, along with that list, to SetSR. A Select on the type string binds "Details",
' "Summary" and "Multi" reports differently, and the report's DataSource is restored for every
' type except "Multi". Option Compare Text makes every "=" and "<>" string comparison below
' case-insensitive, including table, column and type names.
Option Compare Text


Imports Markdig
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports FinishedReporting
Imports PELLANIATools
Imports System.Collections.Generic
Imports ScheduleObjects


Partial Public Class SchedulerExecution

#Region "UpdateReportDatasources"

    ''' <summary>
    ''' Type picks the binding branch and is passed on to SetSR. CurrentReport is only forwarded to
    ''' SetSR. ReportDataSet is changed in place: its Namespace is set and chart argument columns
    ''' may be retyped. Any exception that escapes the inner handlers ends the method at the outer
    ''' Catch, and steps already applied stay in effect.
    ''' </summary>
    Private Sub UpdateReportDatasources(ReportDataSet As DataSet, Type As String, Report As XtraReport, CurrentReport As ViewInfo)
        Try
            ' This is the caller's DataSet object, so the caller sees the new Namespace after this
            ' method returns.
            ReportDataSet.Namespace = "PELLANIAData"

            ' Dset is a second reference to the same DataSet, not a copy. Passing Dset or
            ' ReportDataSet gives a control the same data.
            Dim Dset As DataSet = ReportDataSet

            ' ControlList holds one entry for each recorded component: a type tag, the control
            ' name and the DataMember it had before rebinding. It is filled before
            ' Report.DataSource is cleared. GetDataMember and SetSR read it later to recover those
            ' designed members.
            Dim ControlList As List(Of ComponentInfo) = New List(Of ComponentInfo)
            ' Need to build the components and reset them based on the reporttype or whatever
            For k As Integer = 0 To Report.CalculatedFields.Count - 1
                ' Calculated fields are pointed at the dataset before the scan. They are set again
                ' after Report.DataSource is cleared.
                Report.CalculatedFields(k).DataSource = ReportDataSet
            Next

            ' This first pass over Report.Controls only records members; nothing is rebound here.
            ' A fresh ComponentInfo is made on each iteration. The four type checks name distinct
            ' classes, so a control adds at most one entry.
            For i As Integer = 0 To Report.Controls.Count - 1
                Dim Info As New ComponentInfo

                If i >= Report.Controls.Count Then Exit For
                ' A DetailReportBand is recorded under the tag "DetailBand" with its DataMember.
                ' Its DataSource is set later, inside the Select, and its DataMember is never
                ' changed in this method.
                If TypeOf (Report.Controls(i)) Is DetailReportBand Then
                    Dim subRep = CType(Report.Controls(i), DetailReportBand)
                    Info.Type = "DetailBand"
                    Info.Name = subRep.Name
                    Info.Member = subRep.DataMember
                    ControlList.Add(Info)
                End If

                ' Pivots found directly in Report.Controls are only recorded at this point. They
                ' get their binding in the later passes that walk bands and sub-bands.
                If TypeOf (Report.Controls(i)) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                    Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = Report.Controls(i)
                    Info.Type = "Pivot"
                    Info.Name = pivot.Name
                    Info.Member = pivot.DataMember
                    ControlList.Add(Info)
                End If

                If TypeOf (Report.Controls(i)) Is XRCrossTab Then
                    Dim Cross As XRCrossTab = Report.Controls(i)
                    Info.Type = "CrossTab"
                    Info.Name = Cross.Name
                    Info.Member = Cross.DataMember
                    ControlList.Add(Info)
                End If

                ' A chart recorded here and again in the band pass can leave two "Chart" entries
                ' with the same name in ControlList.
                If TypeOf (Report.Controls(i)) Is DevExpress.XtraReports.UI.XRChart Then
                    Dim chart As DevExpress.XtraReports.UI.XRChart = Report.Controls(i)
                    Info.Type = "Chart"
                    Info.Name = chart.Name
                    Info.Member = chart.DataMember
                    ControlList.Add(Info)
                End If
            Next

            ' This pass covers charts, pivots and cross tabs sitting directly on a top-level band.
            ' Each is recorded into ControlList with its designed member; pivots and cross tabs are
            ' then rebound right away to the member just recorded.
            For x As Integer = 0 To Report.Bands.Count - 1
                For ctrl As Integer = 0 To Report.Bands(x).Controls.Count - 1
                    ' For charts, the recording is inside the Try. If a column retype below fails,
                    ' the entry already added stays in ControlList.
                    If TypeOf (Report.Bands(x).Controls(ctrl)) Is DevExpress.XtraReports.UI.XRChart Then
                        Try
                            Dim chart As DevExpress.XtraReports.UI.XRChart = Report.Bands(x).Controls(ctrl)
                            Dim Info As New ComponentInfo
                            Info.Type = "Chart"
                            Info.Name = chart.Name
                            Info.Member = chart.DataMember
                            ControlList.Add(Info)
                            ' Each series is checked against every column of every table. For
                            ' example, a series with ArgumentDataMember "shipdate" and
                            ' ArgumentScaleType DateTime matches a String column "ShipDate",
                            ' because the comparison ignores case. That column's DataType then
                            ' becomes Date. If several tables share the column name, each one is
                            ' checked.
                            For chcnt As Integer = 0 To chart.Series.Count - 1
                                For Each dt As DataTable In ReportDataSet.Tables
                                    For Each dc As DataColumn In dt.Columns
                                        If chart.Series(chcnt).ArgumentDataMember = dc.ColumnName Then
                                            Dim st As ScaleType = chart.Series(chcnt).ArgumentScaleType
                                            ' ADO.NET throws when DataType is changed on a
                                            ' DataColumn that already holds rows. The Try
                                            ' swallows that; the chart is already in ControlList.
                                            If st = ScaleType.DateTime AndAlso dc.DataType.ToString <> "System.DateTime" Then
                                                dc.DataType = GetType(Date)
                                            End If
                                        End If
                                    Next
                                Next
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                    ' The Add runs before the lookup, so ControlList already holds an entry for
                    ' this pivot's name when GetDataMember is called.
                    If TypeOf (Report.Bands(x).Controls(ctrl)) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                        Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(x).Controls(ctrl)
                        ControlList.Add(New ComponentInfo With {.Type = "Pivot", .Name = pivot.Name, .Member = pivot.DataMember})
                        pivot.DataSource = ReportDataSet
                        pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                    End If
                    ' The cross tab is recorded, pointed at the shared dataset through Dset, and
                    ' given the member looked up from ControlList. The "Details" and "Summary"
                    ' branches later overwrite that member with a fixed table name.
                    If TypeOf (Report.Bands(x).Controls(ctrl)) Is XRCrossTab Then
                        Dim Cross As XRCrossTab = Report.Bands(x).Controls(ctrl)
                        ControlList.Add(New ComponentInfo With {.Type = "CrossTab", .Name = Cross.Name, .Member = Cross.DataMember})
                        Cross.DataSource = Dset
                        Cross.DataMember = GetDataMember(ControlList, "CrossTab", Cross.Name)
                    End If
                Next
            Next

            ' The report stays unbound while subreports and components are rebound. The closing If
            ' restores it for every type except "Multi".
            Report.DataSource = Nothing
            ' Need to build the components and reset them based on the reporttype or whatever
            For k As Integer = 0 To Report.FormattingRuleSheet.Count - 1
                ' Formatting rules read the same dataset as the calculated fields, so expressions
                ' in both resolve against one set of tables.
                Report.FormattingRuleSheet(k).DataSource = ReportDataSet
            Next

            For k As Integer = 0 To Report.CalculatedFields.Count - 1
                Report.CalculatedFields(k).DataSource = ReportDataSet
            Next
            ' This second pass passes every subreport under a band to SetSR, each time with the
            ' same Type, CurrentReport, dataset and ControlList. DetailReportBand is not in the
            ' list below, so it falls through to the ElseIf branch further down.
            For i As Integer = 0 To Report.Controls.Count - 1
                If TypeOf (Report.Controls(i)) Is ReportHeaderBand Or
                    TypeOf (Report.Controls(i)) Is PageHeaderBand Or
                    TypeOf (Report.Controls(i)) Is PageFooterBand Or
                    TypeOf (Report.Controls(i)) Is BottomMarginBand Or
                TypeOf (Report.Controls(i)) Is DetailBand Or
                TypeOf (Report.Controls(i)) Is TopMarginBand Or
                TypeOf (Report.Controls(i)) Is ReportFooterBand Or
                    TypeOf (Report.Controls(i)) Is GroupHeaderBand Or
                    TypeOf (Report.Controls(i)) Is GroupFooterBand Then
                    ' Each branch casts to its own band type only to reach SubBands. The
                    ' subreports in each sub-band go to SetSR here. Subreports sitting directly on
                    ' the band are handled by the loop after End If.
                    If TypeOf (Report.Controls(i)) Is DetailBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), DetailBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), DetailBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), DetailBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), DetailBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is ReportHeaderBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), ReportHeaderBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), ReportHeaderBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), ReportHeaderBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), ReportHeaderBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is PageHeaderBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), PageHeaderBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), PageHeaderBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), PageHeaderBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), PageHeaderBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is PageFooterBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), PageFooterBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), PageFooterBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), PageFooterBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), PageFooterBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is BottomMarginBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), BottomMarginBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), BottomMarginBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), BottomMarginBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), BottomMarginBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is ReportFooterBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), ReportFooterBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), ReportFooterBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), ReportFooterBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), ReportFooterBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is GroupHeaderBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), GroupHeaderBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), GroupHeaderBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), GroupHeaderBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), GroupHeaderBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is GroupFooterBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), GroupFooterBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), GroupFooterBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), GroupFooterBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), GroupFooterBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    ElseIf TypeOf (Report.Controls(i)) Is TopMarginBand Then
                        For sub1 As Integer = 0 To CType(Report.Controls(i), TopMarginBand).SubBands.Count - 1
                            For sub2 As Integer = 0 To CType(Report.Controls(i), TopMarginBand).SubBands(sub1).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(i), TopMarginBand).SubBands(sub1)).Controls(sub2) Is XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(i), TopMarginBand).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If
                            Next

                        Next
                    End If
                    'SCR35583 added this for standard/sub bands
                    For sub0 As Integer = 0 To Report.Controls(i).Controls.Count - 1
                        If TypeOf (Report.Controls(i)).Controls(sub0) Is XRSubreport Then
                            SetSR(CType(Report.Controls(i).Controls(sub0), XRSubreport), Type, CurrentReport, Dset, ControlList)
                        End If
                    Next
                ElseIf TypeOf (Report.Controls(i)) Is DetailReportBand Then
                    ' The children of a DetailReportBand are its own bands. Only their direct
                    ' controls are visited here. The sub-bands of these inner bands are scanned
                    ' only in the "Multi" branch.
                    For sub2 As Integer = 0 To Report.Controls(i).Controls.Count - 1
                        If TypeOf (Report.Controls(i).Controls(sub2)) Is ReportHeaderBand Or
                            TypeOf (Report.Controls(i).Controls(sub2)) Is PageHeaderBand Or
                            TypeOf (Report.Controls(i).Controls(sub2)) Is PageFooterBand Or
                            TypeOf (Report.Controls(i).Controls(sub2)) Is BottomMarginBand Or
                        TypeOf (Report.Controls(i).Controls(sub2)) Is DetailBand Or
                        TypeOf (Report.Controls(i).Controls(sub2)) Is TopMarginBand Or
                        TypeOf (Report.Controls(i).Controls(sub2)) Is ReportFooterBand Or
                            TypeOf (Report.Controls(i).Controls(sub2)) Is GroupHeaderBand Or
                            TypeOf (Report.Controls(i).Controls(sub2)) Is GroupFooterBand Then

                            For x4 As Integer = 0 To Report.Controls(i).Controls(sub2).Controls.Count - 1
                                If TypeOf (Report.Controls(i).Controls(sub2).Controls(x4)) Is XRSubreport Then
                                    SetSR(CType(Report.Controls(i).Controls(sub2).Controls(x4), XRSubreport), Type, CurrentReport, Dset, ControlList)
                                End If

                                ' A pivot inside a detail report band gets its member from
                                ' ControlList by name. The cross tab below only gets the dataset
                                ' and keeps whatever DataMember it already had.
                                If TypeOf (Report.Controls(i).Controls(sub2).Controls(x4)) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                    Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = Report.Controls(i).Controls(sub2).Controls(x4)
                                    pivot.DataSource = ReportDataSet
                                    pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                                End If
                                If TypeOf (Report.Controls(i).Controls(sub2).Controls(x4)) Is XRCrossTab Then
                                    Dim Cross As XRCrossTab = Report.Controls(i).Controls(sub2).Controls(x4)
                                    Cross.DataSource = ReportDataSet
                                End If
                            Next

                        End If
                    Next
                End If
            Next

            ' The comparison ignores case, so a Type of "details" or "SUMMARY" also selects a
            ' branch.
            Select Case Type
                Case "Details"

                    ' The report's DataMember becomes the Type string itself. The dataset
                    ' therefore needs a table named "Details" for this branch, or "Summary" for
                    ' the next one.
                    Report.DataSource = ReportDataSet
                    Report.DataMember = Type
                    For sF0 As Integer = 0 To Report.Bands.Count - 1
                        ' Only the DataSource of a detail report band is replaced, so the band
                        ' keeps its designed DataMember. A failure on one band is discarded, and
                        ' the rest of that band's controls are still processed.
                        If TypeOf (Report.Bands(sF0)) Is DetailReportBand Then
                            Dim SQ1 As DetailReportBand = CType(Report.Bands(sF0), DetailReportBand)
                            Try
                                SQ1.DataSource = ReportDataSet
                            Catch ex As Exception

                            End Try
                        End If
                        For t As Integer = 0 To Report.Bands(sF0).Controls.Count - 1
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is XRChart Then
                                Try
                                    Dim Chart As DevExpress.XtraReports.UI.XRChart = Report.Bands(sF0).Controls(t)

                                    ' BeginInit defers the chart's updates while its source,
                                    ' member and series are changed together. The Finally below
                                    ' always pairs it with EndInit.
                                    Chart.BeginInit()
                                    Try
                                        Chart.DataSource = ReportDataSet
                                        ' The chart's member comes from ControlList first. The
                                        ' per-series search below runs only when that lookup gives
                                        ' an empty string.
                                        Chart.DataMember = GetDataMember(ControlList, "Chart", Chart.Name)

                                        ' When CheckChartVersion returns True for the run's
                                        ' ReturnView, a chart still using the palette named
                                        ' "Default" is switched to "Office". Other palette names
                                        ' are left alone.
                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) Then
                                            If Chart.PaletteName = "Default" Then
                                                Chart.PaletteName = "Office"
                                            End If
                                        End If

                                        ' Every series gets the dataset. The member search runs
                                        ' only while Chart.DataMember is empty, so the first
                                        ' series that resolves a member fixes it for all later
                                        ' series.
                                        For s As Integer = 0 To Chart.Series.Count - 1

                                            Chart.Series(s).DataSource = ReportDataSet
                                            If Chart.DataMember = "" Then

                                                Dim toggle As Boolean = False

                                                ' Calculated fields are checked before table
                                                ' columns. For example, if a series argument is
                                                ' "Margin" and a calculated field named "margin" has
                                                ' DataMember "Orders", the chart member becomes
                                                ' "Orders". If that field's DataMember is empty, the
                                                ' chart member stays empty and the next series
                                                ' searches again.
                                                For n As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If Chart.Series(s).ArgumentDataMember = Report.CalculatedFields(n).Name Then
                                                        Chart.DataMember = Report.CalculatedFields(n).DataMember
                                                        toggle = True
                                                        Exit For
                                                    End If
                                                Next
                                                If toggle = False Then
                                                    ' Tables are searched in dataset order, and the
                                                    ' first table with a column matching the argument
                                                    ' name wins. Exit For leaves only the column loop;
                                                    ' the toggle check then leaves the table loop.
                                                    For Cnt As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each DC As DataColumn In ReportDataSet.Tables(Cnt).Columns
                                                            If Chart.Series(s).ArgumentDataMember = DC.ColumnName Then
                                                                Chart.DataMember = ReportDataSet.Tables(Cnt).TableName
                                                                toggle = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If toggle Then Exit For
                                                    Next
                                                End If

                                                ' "Details" is the last fallback, and it applies
                                                ' only when the chart has no SeriesDataMember.
                                                ' Otherwise the chart member is left empty.
                                                If toggle = False Then
                                                    If Chart.SeriesDataMember = "" Then
                                                        Chart.DataMember = "Details"
                                                    End If
                                                End If

                                            End If
                                        Next
                                        ' Series field paths are normalized only after the chart's
                                        ' member and every series' DataSource are set, and while
                                        ' the chart is still inside BeginInit.
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(Chart, ReportDataSet)
                                    Finally
                                        ' EndInit runs even when a step above throws. The
                                        ' exception then reaches the Catch, and the loop moves on
                                        ' to the next control.
                                        Chart.EndInit()
                                    End Try
                                Catch ex As Exception
                                    ' In this branch a chart failure is logged as a warning with
                                    ' code 9018 and does not stop the loop.
                                    GlobalVars.WriteLog(GlobalVars.ProcessID, JobName, "Error Updating Finished Report Datasources: " & ex.Message, False, "", "Warning", 9018, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                                End Try
                            End If
                            ' Here a pivot on a band is bound to "Details" regardless of the
                            ' member found for it in ControlList during the band pass.
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(sF0).Controls(t)
                                pivot.DataSource = ReportDataSet
                                pivot.DataMember = "Details"
                            End If
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is XRCrossTab Then
                                Dim Cross As XRCrossTab = Report.Bands(sF0).Controls(t)
                                Cross.DataSource = ReportDataSet
                                Cross.DataMember = "Details"

                            End If
                        Next
                        ' Pivots in sub-bands still take their member from ControlList. Cross tabs
                        ' in sub-bands only get the dataset, unlike cross tabs directly on a band,
                        ' which are forced to "Details".
                        For y As Integer = 0 To Report.Bands(sF0).SubBands.Count - 1
                            For z As Integer = 0 To Report.Bands(sF0).SubBands(y).Controls.Count - 1
                                If TypeOf (Report.Bands(sF0).SubBands(y)).Controls(z) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                    Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = DirectCast(Report.Bands(sF0).SubBands(y), SubBand).Controls(z)
                                    pivot.DataSource = ReportDataSet
                                    pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                                End If
                                If TypeOf (Report.Bands(sF0).SubBands(y)).Controls(z) Is XRCrossTab Then
                                    Dim Cross As XRCrossTab = DirectCast(Report.Bands(sF0).SubBands(y), SubBand).Controls(z)
                                    Cross.DataSource = ReportDataSet
                                End If
                            Next
                        Next


                    Next
                ' This branch mirrors "Details", with "Summary" used as the report member, the
                ' chart fallback and the fixed pivot and cross tab member. Here chart failures are
                ' discarded without a log entry.
                Case "Summary"

                    Report.DataSource = ReportDataSet
                    Report.DataMember = Type
                    For sF0 As Integer = 0 To Report.Bands.Count - 1
                        If TypeOf (Report.Bands(sF0)) Is DetailReportBand Then
                            Dim SQ1 As DetailReportBand = CType(Report.Bands(sF0), DetailReportBand)
                            Try
                                SQ1.DataSource = ReportDataSet
                            Catch ex As Exception

                            End Try
                        End If
                        For t As Integer = 0 To Report.Bands(sF0).Controls.Count - 1
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is XRChart Then
                                Try
                                    Dim Chart As DevExpress.XtraReports.UI.XRChart = Report.Bands(sF0).Controls(t)

                                    Chart.BeginInit()
                                    Try
                                        Chart.DataSource = ReportDataSet
                                        Chart.DataMember = GetDataMember(ControlList, "Chart", Chart.Name)

                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) Then
                                            If Chart.PaletteName = "Default" Then
                                                Chart.PaletteName = "Office"
                                            End If
                                        End If

                                        For s As Integer = 0 To Chart.Series.Count - 1

                                            Chart.Series(s).DataSource = ReportDataSet
                                            If Chart.DataMember = "" Then

                                                Dim toggle As Boolean = False

                                                For n As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If Chart.Series(s).ArgumentDataMember = Report.CalculatedFields(n).Name Then
                                                        Chart.DataMember = Report.CalculatedFields(n).DataMember
                                                        toggle = True
                                                        Exit For
                                                    End If
                                                Next
                                                If toggle = False Then
                                                    For Cnt As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each DC As DataColumn In ReportDataSet.Tables(Cnt).Columns
                                                            If Chart.Series(s).ArgumentDataMember = DC.ColumnName Then
                                                                Chart.DataMember = ReportDataSet.Tables(Cnt).TableName
                                                                toggle = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If toggle Then Exit For
                                                    Next
                                                End If

                                                If toggle = False Then
                                                    If Chart.SeriesDataMember = "" Then
                                                        ' Same fallback rule as the "Details" branch: the
                                                        ' chart gets "Summary" only when it has no
                                                        ' SeriesDataMember.
                                                        Chart.DataMember = "Summary"
                                                    End If
                                                End If

                                            End If
                                        Next
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(Chart, ReportDataSet)
                                    Finally
                                        Chart.EndInit()
                                    End Try
                                Catch ex As Exception
                                End Try
                            End If
                            ' A pivot directly on a band is forced to "Summary", overriding the
                            ' member set earlier from ControlList.
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is XRPivotGrid Then
                                Dim pivot As XRPivotGrid = Report.Bands(sF0).Controls(t)
                                pivot.DataSource = ReportDataSet
                                pivot.DataMember = "Summary"
                            End If
                            If TypeOf (Report.Bands(sF0).Controls(t)) Is XRCrossTab Then
                                Dim Cross As XRCrossTab = Report.Bands(sF0).Controls(t)
                                Cross.DataSource = ReportDataSet
                                Cross.DataMember = "Summary"
                            End If
                        Next

                        ' Sub-band handling matches the "Details" branch: pivots use the
                        ' ControlList lookup, and cross tabs get only the dataset.
                        For y As Integer = 0 To Report.Bands(sF0).SubBands.Count - 1
                            For z As Integer = 0 To Report.Bands(sF0).SubBands(y).Controls.Count - 1
                                If TypeOf (Report.Bands(sF0).SubBands(y)).Controls(z) Is XRPivotGrid Then
                                    Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = DirectCast(Report.Bands(sF0).SubBands(y), SubBand).Controls(z)
                                    pivot.DataSource = ReportDataSet
                                    pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                                End If
                                If TypeOf (Report.Bands(sF0).SubBands(y)).Controls(z) Is XRCrossTab Then
                                    Dim Cross As XRCrossTab = DirectCast(Report.Bands(sF0).SubBands(y), SubBand).Controls(z)
                                    Cross.DataSource = ReportDataSet
                                End If
                            Next
                        Next


                    Next
                Case "Multi"

                    ' The report stays unbound in this branch; the closing If skips restoring it
                    ' for "Multi". Data reaches the output only through detail report bands,
                    ' subreports and the components bound below.
                    Report.DataSource = Nothing
                    For sF0 As Integer = 0 To Report.Bands.Count - 1
                        If TypeOf (Report.Bands(sF0)) Is DetailReportBand Then
                            Dim SQ1 As DetailReportBand = CType(Report.Bands(sF0), DetailReportBand)
                            Try
                                SQ1.DataSource = ReportDataSet
                            Catch ex As Exception

                            End Try
                        End If
                        For d As Integer = 0 To Report.Bands(sF0).Controls.Count - 1
                            If TypeOf (Report.Bands(sF0).Controls(d)) Is XRSubreport Then
                                ' A subreport placed directly on a top-level band was already
                                ' passed to SetSR in the earlier pass, so here it reaches SetSR a
                                ' second time.
                                SetSR(Report.Bands(sF0).Controls(d), Type, CurrentReport, Dset, ControlList)
                            End If
                            If TypeOf (Report.Bands(sF0).Controls(d)) Is XRChart Then
                                Try
                                    Dim Chart As DevExpress.XtraReports.UI.XRChart = Report.Bands(sF0).Controls(d)

                                    Chart.BeginInit()
                                    Try
                                        ' Chart handling matches the other branches, except that
                                        ' failures are discarded without a log entry.
                                        Chart.DataSource = ReportDataSet

                                        Chart.DataMember = GetDataMember(ControlList, "Chart", Chart.Name)
                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) Then
                                            If Chart.PaletteName = "Default" Then
                                                Chart.PaletteName = "Office"
                                            End If
                                        End If

                                        For s As Integer = 0 To Chart.Series.Count - 1

                                            Chart.Series(s).DataSource = ReportDataSet
                                            If Chart.DataMember = "" Then

                                                Dim toggle As Boolean = False

                                                For n As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If Chart.Series(s).ArgumentDataMember = Report.CalculatedFields(n).Name Then
                                                        Chart.DataMember = Report.CalculatedFields(n).DataMember
                                                        toggle = True
                                                        Exit For
                                                    End If
                                                Next
                                                If toggle = False Then
                                                    For Cnt As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each DC As DataColumn In ReportDataSet.Tables(Cnt).Columns
                                                            If Chart.Series(s).ArgumentDataMember = DC.ColumnName Then
                                                                Chart.DataMember = ReportDataSet.Tables(Cnt).TableName
                                                                toggle = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If toggle Then Exit For
                                                    Next
                                                End If

                                                If toggle = False Then
                                                    If Chart.SeriesDataMember = "" Then
                                                        ' The fallback member here is "Details", not the
                                                        ' Type string, because no "Multi" table is assumed.
                                                        Chart.DataMember = "Details"
                                                    End If
                                                End If

                                            End If
                                        Next
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(Chart, ReportDataSet)
                                    Finally
                                        Chart.EndInit()
                                    End Try
                                Catch ex As Exception

                                End Try
                            End If

                            ' This covers bands that appear as controls of a band, such as the
                            ' inner bands of a DetailReportBand. Every listed type derives from
                            ' Band, so the cast to Band reaches SubBands for all of them.
                            If TypeOf (Report.Bands(sF0).Controls(d)) Is ReportHeaderBand Or
                            TypeOf (Report.Bands(sF0).Controls(d)) Is PageHeaderBand Or
                            TypeOf (Report.Bands(sF0).Controls(d)) Is PageFooterBand Or
                            TypeOf (Report.Bands(sF0).Controls(d)) Is BottomMarginBand Or
                        TypeOf (Report.Bands(sF0).Controls(d)) Is DetailBand Or
                        TypeOf (Report.Bands(sF0).Controls(d)) Is TopMarginBand Or
                        TypeOf (Report.Bands(sF0).Controls(d)) Is ReportFooterBand Or
                        TypeOf (Report.Bands(sF0).Controls(d)) Is GroupHeaderBand Or
                        TypeOf (Report.Bands(sF0).Controls(d)) Is GroupFooterBand Then
                                For sub1 As Integer = 0 To CType(Report.Bands(sF0).Controls(d), Band).SubBands.Count - 1
                                    For sub2 As Integer = 0 To CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls.Count - 1
                                        If TypeOf (CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2)) Is XRSubreport Then
                                            ' Subreports in the sub-bands of these inner bands
                                            ' reach SetSR only in this branch; the earlier pass
                                            ' did not visit them.
                                            SetSR(CType(CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2), XRSubreport), Type, CurrentReport, Dset, ControlList) 'get all subs here
                                        End If
                                        If TypeOf (CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2)) Is XRPivotGrid Then
                                            Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2)
                                            pivot.DataSource = ReportDataSet
                                            ' A pivot in a nested sub-band gets its member from
                                            ' ControlList. The cross tab below keeps its existing
                                            ' DataMember and only gets the dataset.
                                            pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                                        End If
                                        If TypeOf (CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2)) Is XRCrossTab Then
                                            Dim Cross As XRCrossTab = CType(Report.Bands(sF0).Controls(d), Band).SubBands(sub1).Controls(sub2)
                                            Cross.DataSource = ReportDataSet
                                        End If
                                    Next

                                Next
                            End If
                            ' A pivot directly on a band keeps its ControlList member in "Multi"
                            ' rather than being forced to a fixed table. Cross tabs get only the
                            ' dataset.
                            If TypeOf (Report.Bands(sF0).Controls(d)) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim pivot As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(sF0).Controls(d)
                                pivot.DataSource = ReportDataSet
                                pivot.DataMember = GetDataMember(ControlList, "Pivot", pivot.Name)
                            End If
                            If TypeOf (Report.Bands(sF0).Controls(d)) Is XRCrossTab Then
                                Dim Cross As XRCrossTab = Report.Bands(sF0).Controls(d)
                                Cross.DataSource = ReportDataSet
                            End If
                        Next
                    Next
                Case Else
                    ' For any other type string, DataMember is cleared, and the If below then
                    ' binds the report to the whole dataset with no member. Charts and pivots keep
                    ' what the earlier passes gave them.
                    Report.DataMember = ""
            End Select
            If Type <> "Multi" Then
                ' For "Details" and "Summary" this sets again the same source assigned at the
                ' start of their branch. For unmatched types it is the only report binding.
                Report.DataSource = ReportDataSet
            End If
        Catch ex As Exception
            ' Any exception not handled by an inner Try lands here. The rest of the rebinding is
            ' skipped, and the warning is logged with code 9018 under the scheduler job's name.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.SchedulerJob.Job.JobName, "Error Updating Finished Report Datasources: " & ex.Message, False, "", "Warning", 9018, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

End Class
