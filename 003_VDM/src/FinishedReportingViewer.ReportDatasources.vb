' Rebinds an already loaded DevExpress report to a newly filled DataSet: the report, its
' calculated fields, formatting rules, detail report bands, charts, pivot grids, cross-tabs and
' subreports. It first records the DataMember that each chart, pivot and detail report band has in
' the layout. It then clears the report's own binding and walks the band tree, passing each
' subreport to SetSR and binding pivots and cross-tabs. A Select Case on Type binds charts, pivots
' and cross-tabs for that mode, and the report's binding is restored unless Type is "Multi".
' Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text

#Region " Imports "
Imports Microsoft.Data.SqlClient
Imports XRReports = DevExpress.XtraReports.UI

#End Region

Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Private Routines "

    ''' <summary>
    ''' Type selects the binding mode. "Details" and "Summary" bind the report to the table of that
    ''' name. "Multi" leaves the report itself unbound and binds only its bands and controls. Any
    ''' other value, including an empty string or Nothing, clears Report.DataMember but still binds
    ''' the whole dataset at the end. A Nothing dataset or report throws on first use and lands in
    ''' the logging handler at the bottom, so the caller never receives an exception from this
    ''' routine.
    ''' </summary>
    Private Sub UpdateReportDatasources(ByVal ReportDataSet As DataSet,
                                        ByVal Type As String,
                                        ByVal Report As XRReports.XtraReport)

        Try

            ' The namespace is set on the caller's DataSet object itself, so the caller sees the
            ' change after this routine returns.
            ReportDataSet.Namespace = "VDMData"

            ' Stored in a class-level field before any SetSR call below, so code that reads
            ' SubReportDataset during those calls sees this dataset and not one from an earlier
            ' run.
            SubReportDataset = ReportDataSet
            ' ComponentList holds Type, Name and DataMember for detail report bands, pivots,
            ' cross-tabs and charts, and later GetDataMember calls look entries up by component
            ' type and name. Each entry is recorded before that component's own DataMember is
            ' reassigned, so it keeps the member as the layout had it.
            Dim ComponentList As New List(Of FinishedReporting.ComponentInfo)
            Dim intCount As Integer

            ' Calculated fields get the dataset here and again after the report binding is cleared
            ' below; both passes assign the same object.
            For intCount = 0 To Report.CalculatedFields.Count - 1
                Report.CalculatedFields(intCount).DataSource = ReportDataSet
            Next

            ' First pass over the report's top-level children. A fresh ComponentInfo is built for
            ' each child. A child can be only one of the four checked types, so at most one entry
            ' is added per child. Children of any other type add nothing.
            For intCount = 0 To Report.Controls.Count - 1
                Dim Component As New FinishedReporting.ComponentInfo
                ' A VB For loop fixes its upper bound on entry, so this check ends the loop if the
                ' collection now holds fewer items than it did when the loop began.
                If intCount >= Report.Controls.Count Then Exit For
                If TypeOf (Report.Controls(intCount)) Is XRReports.DetailReportBand Then
                    Dim RepItem As XRReports.DetailReportBand = Report.Controls(intCount)
                    Component.Type = "DetailBand"
                    Component.Name = RepItem.Name
                    Component.Member = RepItem.DataMember
                    ComponentList.Add(Component)
                End If

                If TypeOf (Report.Controls(intCount)) Is XRReports.XRPivotGrid Then
                    Dim RepItem As XRReports.XRPivotGrid = Report.Controls(intCount)
                    Component.Type = "Pivot"
                    Component.Name = RepItem.Name
                    Component.Member = RepItem.DataMember
                    ComponentList.Add(Component)
                End If

                If TypeOf (Report.Controls(intCount)) Is XRReports.XRCrossTab Then
                    Dim RepItem As XRReports.XRCrossTab = Report.Controls(intCount)
                    Component.Type = "CrossTab"
                    Component.Name = RepItem.Name
                    Component.Member = RepItem.DataMember
                    ComponentList.Add(Component)
                End If

                If TypeOf (Report.Controls(intCount)) Is XRReports.XRChart Then
                    Dim RepItem As XRReports.XRChart = Report.Controls(intCount)
                    Component.Type = "Chart"
                    Component.Name = RepItem.Name
                    Component.Member = RepItem.DataMember
                    ComponentList.Add(Component)
                End If

            Next

            Dim intBand As Integer
            Dim intControl As Integer

            ' Charts and pivots inside bands are added to the list; pivots and cross-tabs found here
            ' are bound at once.
            For intBand = 0 To Report.Bands.Count - 1
                ' Only controls placed directly on each band are checked here; controls on
                ' sub-bands and on bands nested in detail report bands are reached by the later
                ' passes.
                For intControl = 0 To Report.Bands(intBand).Controls.Count - 1
                    If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRChart Then
                        ' An exception while reading a chart leaves that chart out of
                        ' ComponentList, and the scan continues with the next control.
                        Try

                            Dim RepItem As XRReports.XRChart = Report.Bands(intBand).Controls(intControl)

                            Dim Component As New FinishedReporting.ComponentInfo
                            Component.Type = "Chart"
                            Component.Name = RepItem.Name
                            Component.Member = RepItem.DataMember


                            ComponentList.Add(Component)

                        Catch ex As Exception

                        End Try
                    End If
                    If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRPivotGrid Then
                        Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).Controls(intControl)
                        ' The entry is added before the lookup, so the list holds a "Pivot" record
                        ' with this name when GetDataMember runs. The pivot is pointed at the
                        ' dataset first and then given the member found in the list.
                        ComponentList.Add(New FinishedReporting.ComponentInfo With {.Type = "Pivot", .Name = RepItem.Name, .Member = RepItem.DataMember})
                        RepItem.DataSource = ReportDataSet
                        RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                    End If
                    If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRCrossTab Then
                        Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).Controls(intControl)
                        ' Cross-tabs only receive the dataset here; their DataMember keeps its
                        ' layout value unless one of the fixed "Details" or "Summary" assignments
                        ' in the band loops below replaces it.
                        RepItem.DataSource = ReportDataSet
                    End If
                Next
            Next

            ' The report's own binding is cleared before the subreport and band passes. It is set
            ' again in the Details and Summary branches and after the Select for every mode except
            ' Multi.
            Report.DataSource = Nothing

            ' Every rule in the formatting rule sheet is pointed at the dataset, whether or not a
            ' control applies it.
            For intCount = 0 To Report.FormattingRuleSheet.Count - 1
                Report.FormattingRuleSheet(intCount).DataSource = ReportDataSet
            Next

            For intCount = 0 To Report.CalculatedFields.Count - 1
                Report.CalculatedFields(intCount).DataSource = ReportDataSet
            Next

            ' Second pass over top-level children. For ordinary bands, subreports on their
            ' sub-bands and directly on the band are handed to SetSR. For detail report bands, the
            ' bands nested inside are searched for subreports, pivots and cross-tabs.
            For intCount = 0 To Report.Controls.Count - 1
                ' Nine ordinary band types qualify here. A DetailReportBand, or any child that is
                ' not one of these bands, falls through to the ElseIf below.
                If TypeOf (Report.Controls(intCount)) Is XRReports.ReportHeaderBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.PageHeaderBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.PageFooterBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.BottomMarginBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.DetailBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.TopMarginBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.ReportFooterBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.GroupHeaderBand Or
                        TypeOf (Report.Controls(intCount)) Is XRReports.GroupFooterBand Then

                    ' One view is fetched for each matching band and shared by every SetSR call
                    ' for that band, including the calls for its sub-bands.
                    Dim View = RunInfo.ReturnView()

                    ' Each branch below does the same work for its band type. It walks the band's
                    ' sub-bands one level deep and passes each subreport found there to SetSR,
                    ' together with the mode, the view and the component list. A subreport nested
                    ' any deeper is not reached by these loops.
                    If TypeOf (Report.Controls(intCount)) Is XRReports.DetailBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    ' CType turns the general control into an XRSubreport for
                                    ' SetSR; the TypeOf test just above ensures the conversion
                                    ' applies.
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.ReportHeaderBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.PageHeaderBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.PageFooterBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.BottomMarginBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.ReportFooterBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.GroupHeaderBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.GroupFooterBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.TopMarginBand Then
                        For intSub As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands.Count - 1
                            For intSubBand As Integer = 0 To CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                If TypeOf (CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                    SetSR(CType(CType(Report.Controls(intCount), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport), Type, View, ComponentList)
                                End If
                            Next
                        Next
                    End If

                    ' intBand is reused here as an index into the band's direct controls. The
                    ' earlier Bands loop has ended, and each later loop that uses intBand starts
                    ' again from zero. Subreports on the band itself are handled after those on
                    ' its sub-bands.
                    For intBand = 0 To Report.Controls(intCount).Controls.Count - 1
                        If TypeOf (Report.Controls(intCount).Controls(intBand)) Is XRReports.XRSubreport Then
                            SetSR(Report.Controls(intCount).Controls(intBand), Type, View, ComponentList)
                        End If
                    Next

                ElseIf TypeOf (Report.Controls(intCount)) Is XRReports.DetailReportBand Then
                    ' A detail report band holds its own bands as children. Only the controls
                    ' placed directly on those child bands are searched here, not their sub-bands.
                    ' A child that is not a band is skipped.
                    For intIndex As Integer = 0 To Report.Controls(intCount).Controls.Count - 1
                        If TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.ReportHeaderBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.PageHeaderBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.PageFooterBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.BottomMarginBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.DetailBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.TopMarginBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.ReportFooterBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.GroupHeaderBand Or
                            TypeOf (Report.Controls(intCount).Controls(intIndex)) Is XRReports.GroupFooterBand Then
                            ' intBand is reused once more, this time as the index into a nested
                            ' band's controls.
                            For intBand = 0 To Report.Controls(intCount).Controls(intIndex).Controls.Count - 1
                                If TypeOf (Report.Controls(intCount).Controls(intIndex).Controls(intBand)) Is XRReports.XRSubreport Then
                                    ' Here a view is fetched for each subreport, not once per band
                                    ' as in the branch above.
                                    Dim View = RunInfo.ReturnView()
                                    SetSR(Report.Controls(intCount).Controls(intIndex).Controls(intBand), Type, View, ComponentList)
                                End If
                                If TypeOf (Report.Controls(intCount).Controls(intIndex).Controls(intBand)) Is XRReports.XRPivotGrid Then
                                    Dim RepItem As XRReports.XRPivotGrid = Report.Controls(intCount).Controls(intIndex).Controls(intBand)
                                    RepItem.DataSource = ReportDataSet
                                    ' A pivot found here takes whatever GetDataMember returns for
                                    ' its name from ComponentList.
                                    RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                                End If
                                If TypeOf (Report.Controls(intCount).Controls(intIndex).Controls(intBand)) Is XRReports.XRCrossTab Then
                                    Dim RepItem As XRReports.XRCrossTab = Report.Controls(intCount).Controls(intIndex).Controls(intBand)
                                    ' As elsewhere, the cross-tab keeps the DataMember it has in
                                    ' the layout.
                                    RepItem.DataSource = ReportDataSet
                                End If
                            Next
                        End If
                    Next

                End If
            Next

            ' Option Compare Text makes these cases match regardless of letter case. For example,
            ' a Type of "summary" takes the Summary branch, and Report.DataMember is then set to
            ' "summary" exactly as passed.
            Select Case Type
                Case "Details"

                    ' In the Details and Summary modes, the report is bound here to the table
                    ' named by Type. The DataSource is assigned once more after the Select.
                    Report.DataSource = ReportDataSet
                    Report.DataMember = Type
                    ' Walks every band of the report. Detail report bands get the dataset. Charts,
                    ' pivots and cross-tabs placed directly on each band are rebound, and so are
                    ' pivots and cross-tabs on its sub-bands.
                    For intBand = 0 To Report.Bands.Count - 1
                        If TypeOf (Report.Bands(intBand)) Is XRReports.DetailReportBand Then
                            Dim DetailBand As XRReports.DetailReportBand = Report.Bands(intBand)
                            ' An exception while binding one detail report band is ignored, so the
                            ' remaining bands are still processed.
                            Try
                                DetailBand.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If

                        For intControl = 0 To Report.Bands(intBand).Controls.Count - 1
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRChart Then
                                Try
                                    Dim RepItem As XRReports.XRChart = Report.Bands(intBand).Controls(intControl)
                                    ' BeginInit holds back the chart's updates while its source,
                                    ' member, palette and series change. The matching EndInit sits
                                    ' in the Finally below, so the chart leaves the init state
                                    ' even when a step throws.
                                    RepItem.BeginInit()

                                    Try
                                        RepItem.DataSource = ReportDataSet
                                        ' The chart's member comes first from the component list.
                                        ' The per-series fallback below runs only while the member
                                        ' is blank, and in VB a Nothing string also equals "", so
                                        ' Nothing counts as blank too.
                                        RepItem.DataMember = GetDataMember(ComponentList, "Chart", RepItem.Name)
                                        ' When CheckChartVersion accepts the current view, a chart
                                        ' still on the palette named "Default" (compared without
                                        ' regard to case) is moved to "Office"; any other palette
                                        ' is kept.
                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) AndAlso RepItem.PaletteName = "Default" Then
                                            RepItem.PaletteName = "Office"
                                        End If
                                        ' Every series receives the dataset. Once a series has
                                        ' given the chart a non-blank member, later series skip
                                        ' the fallback. Example: with a blank member, series 0 on
                                        ' argument "Region", no calculated field of that name, and
                                        ' tables "Details" (no Region) then "Summary" (with
                                        ' Region), the chart member becomes "Summary", and series
                                        ' 1 only receives the dataset.
                                        For SeriesCount As Integer = 0 To RepItem.Series.Count - 1
                                            RepItem.Series(SeriesCount).DataSource = ReportDataSet
                                            If RepItem.DataMember = "" Then
                                                Dim FoundField As Boolean = False
                                                ' First fallback: a calculated field whose name
                                                ' equals the series argument lends its own
                                                ' DataMember to the chart. The first matching field
                                                ' wins, and the table scan is skipped.
                                                For CalcCount As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If RepItem.Series(SeriesCount).ArgumentDataMember = Report.CalculatedFields(CalcCount).Name Then
                                                        RepItem.DataMember = Report.CalculatedFields(CalcCount).DataMember
                                                        FoundField = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not FoundField Then
                                                    ' The table scan stops at the first table with a
                                                    ' matching column. With tables "Details" then
                                                    ' "Summary" both holding "Region", the chart ends up
                                                    ' on "Details".
                                                    For TableCount As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each Column As DataColumn In ReportDataSet.Tables(TableCount).Columns
                                                            If RepItem.Series(SeriesCount).ArgumentDataMember() = Column.ColumnName Then
                                                                RepItem.DataMember = ReportDataSet.Tables(TableCount).TableName
                                                                FoundField = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If FoundField Then Exit For
                                                    Next
                                                End If
                                                ' Last fallback: when nothing matched, a chart with
                                                ' no SeriesDataMember gets the mode's default table.
                                                ' A chart that has a SeriesDataMember keeps a blank
                                                ' member, so the next series runs the fallback
                                                ' again.
                                                If Not FoundField Then
                                                    If RepItem.SeriesDataMember = "" Then
                                                        RepItem.DataMember = "Details"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' Called once the chart member is settled and while the
                                        ' chart is still in its init block, so the normalization
                                        ' sees the final DataMember and dataset.
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(RepItem, ReportDataSet)
                                    Finally
                                        ' Ends the init block whether binding succeeded or threw.
                                        ' An exception then reaches the empty handler below, and
                                        ' the chart keeps whatever was assigned before the
                                        ' failure.
                                        RepItem.EndInit()
                                    End Try
                                Catch ex As Exception

                                End Try
                            End If
                            ' In the Details branch, a pivot or cross-tab placed directly on a
                            ' band is forced onto the "Details" table, replacing any member set
                            ' from ComponentList in the earlier pass. Pivots on sub-bands keep the
                            ' list lookup instead.
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRPivotGrid Then
                                Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                                RepItem.DataMember = "Details"
                            End If
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRCrossTab Then
                                Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                                RepItem.DataMember = "Details"
                            End If
                        Next

                        ' Sub-bands are checked one level deep. Pivots there take the
                        ' ComponentList member, and cross-tabs keep their layout member.
                        For SubCount As Integer = 0 To Report.Bands(intBand).SubBands.Count - 1
                            For Ctl As Integer = 0 To Report.Bands(intBand).SubBands(SubCount).Controls.Count - 1
                                If TypeOf (Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)) Is XRReports.XRPivotGrid Then
                                    Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)
                                    RepItem.DataSource = ReportDataSet
                                    RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                                End If
                                If TypeOf (Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)) Is XRReports.XRCrossTab Then
                                    Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)
                                    RepItem.DataSource = ReportDataSet
                                End If
                            Next
                        Next
                    Next
                ' Same steps as the Details branch. "Summary" is used as the chart fallback table
                ' and as the fixed member for pivots and cross-tabs placed directly on bands.
                Case "Summary"

                    Report.DataSource = ReportDataSet
                    Report.DataMember = Type
                    For intBand = 0 To Report.Bands.Count - 1
                        If TypeOf (Report.Bands(intBand)) Is XRReports.DetailReportBand Then
                            Dim DetailBand As XRReports.DetailReportBand = Report.Bands(intBand)
                            Try
                                DetailBand.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If

                        For intControl = 0 To Report.Bands(intBand).Controls.Count - 1
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRChart Then
                                Try
                                    Dim RepItem As XRReports.XRChart = Report.Bands(intBand).Controls(intControl)
                                    RepItem.BeginInit()

                                    Try
                                        RepItem.DataSource = ReportDataSet
                                        RepItem.DataMember = GetDataMember(ComponentList, "Chart", RepItem.Name)
                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) AndAlso RepItem.PaletteName = "Default" Then
                                            RepItem.PaletteName = "Office"
                                        End If
                                        For SeriesCount As Integer = 0 To RepItem.Series.Count - 1
                                            RepItem.Series(SeriesCount).DataSource = ReportDataSet
                                            If RepItem.DataMember = "" Then
                                                Dim FoundField As Boolean = False
                                                For CalcCount As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If RepItem.Series(SeriesCount).ArgumentDataMember = Report.CalculatedFields(CalcCount).Name Then
                                                        RepItem.DataMember = Report.CalculatedFields(CalcCount).DataMember
                                                        FoundField = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not FoundField Then
                                                    For TableCount As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each Column As DataColumn In ReportDataSet.Tables(TableCount).Columns
                                                            If RepItem.Series(SeriesCount).ArgumentDataMember() = Column.ColumnName Then
                                                                RepItem.DataMember = ReportDataSet.Tables(TableCount).TableName
                                                                FoundField = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If FoundField Then Exit For
                                                    Next
                                                End If
                                                If Not FoundField Then
                                                    If RepItem.SeriesDataMember = "" Then
                                                        RepItem.DataMember = "Summary"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(RepItem, ReportDataSet)
                                    Finally
                                        RepItem.EndInit()
                                    End Try
                                Catch ex As Exception

                                End Try
                            End If
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRPivotGrid Then
                                Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                                RepItem.DataMember = "Summary"
                            End If
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRCrossTab Then
                                Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                                RepItem.DataMember = "Summary"
                            End If
                        Next

                        For SubCount As Integer = 0 To Report.Bands(intBand).SubBands.Count - 1
                            For Ctl As Integer = 0 To Report.Bands(intBand).SubBands(SubCount).Controls.Count - 1
                                If TypeOf (Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)) Is XRReports.XRPivotGrid Then
                                    Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)
                                    RepItem.DataSource = ReportDataSet
                                    RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                                End If
                                If TypeOf (Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)) Is XRReports.XRCrossTab Then
                                    Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).SubBands(SubCount).Controls(Ctl)
                                    RepItem.DataSource = ReportDataSet
                                End If
                            Next
                        Next
                    Next
                ' In Multi mode the report itself stays unbound, and no Report.DataMember is set.
                ' Charts fall back to "Details", and pivots use the ComponentList member instead
                ' of a fixed table.
                Case "Multi"

                    Report.DataSource = Nothing
                    ' This band walk follows the other modes for detail report bands and charts.
                    ' It also descends into bands that are children of another band, as happens
                    ' inside a detail report band.
                    For intBand = 0 To Report.Bands.Count - 1
                        If TypeOf (Report.Bands(intBand)) Is XRReports.DetailReportBand Then
                            Dim DetailBand As XRReports.DetailReportBand = Report.Bands(intBand)
                            Try
                                DetailBand.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If

                        For intControl = 0 To Report.Bands(intBand).Controls.Count - 1
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRChart Then
                                Try
                                    Dim RepItem As XRReports.XRChart = Report.Bands(intBand).Controls(intControl)
                                    RepItem.BeginInit()

                                    Try
                                        RepItem.DataSource = ReportDataSet
                                        RepItem.DataMember = GetDataMember(ComponentList, "Chart", RepItem.Name)
                                        If CheckChartVersion(GlobalVars.RunInfo.ReturnView) AndAlso RepItem.PaletteName = "Default" Then
                                            RepItem.PaletteName = "Office"
                                        End If
                                        For SeriesCount As Integer = 0 To RepItem.Series.Count - 1
                                            RepItem.Series(SeriesCount).DataSource = ReportDataSet
                                            If RepItem.DataMember = "" Then
                                                Dim FoundField As Boolean = False
                                                For CalcCount As Integer = 0 To Report.CalculatedFields.Count - 1
                                                    If RepItem.Series(SeriesCount).ArgumentDataMember = Report.CalculatedFields(CalcCount).Name Then
                                                        RepItem.DataMember = Report.CalculatedFields(CalcCount).DataMember
                                                        FoundField = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not FoundField Then
                                                    For TableCount As Integer = 0 To ReportDataSet.Tables.Count - 1
                                                        For Each Column As DataColumn In ReportDataSet.Tables(TableCount).Columns
                                                            If RepItem.Series(SeriesCount).ArgumentDataMember() = Column.ColumnName Then
                                                                RepItem.DataMember = ReportDataSet.Tables(TableCount).TableName
                                                                FoundField = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If FoundField Then Exit For
                                                    Next
                                                End If
                                                If Not FoundField Then
                                                    If RepItem.SeriesDataMember = "" Then
                                                        RepItem.DataMember = "Details"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        FinishedReportChartBinding.NormalizeSeriesFieldPaths(RepItem, ReportDataSet)
                                    Finally
                                        RepItem.EndInit()
                                    End Try
                                Catch ex As Exception

                                End Try
                            End If

                            ' When the band is a detail report band holding a report footer band,
                            ' the pivots and cross-tabs placed directly on that footer are bound
                            ' here. For the other nested band types, only their sub-bands are
                            ' searched, in the block below.
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.ReportFooterBand Then
                                For SubBand As Integer = 0 To Report.Bands(intBand).Controls(intControl).Controls.Count - 1
                                    If TypeOf (Report.Bands(intBand).Controls(intControl).Controls(SubBand)) Is XRReports.XRPivotGrid Then
                                        Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).Controls(intControl).Controls(SubBand)
                                        RepItem.DataSource = ReportDataSet
                                        RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                                    End If
                                    If TypeOf (Report.Bands(intBand).Controls(intControl).Controls(SubBand)) Is XRReports.XRCrossTab Then
                                        Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).Controls(intControl).Controls(SubBand)
                                        RepItem.DataSource = ReportDataSet
                                    End If
                                Next
                            End If

                            ' The same nine ordinary band types qualify as in the top-level pass.
                            ' A nested report footer band matches here too, so its sub-bands are
                            ' searched in addition to the direct controls handled above.
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.ReportHeaderBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.PageHeaderBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.PageFooterBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.BottomMarginBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.DetailBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.TopMarginBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.ReportFooterBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.GroupHeaderBand Or
                        TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.GroupFooterBand Then
                                ' DirectCast is enough here because the TypeOf test above has
                                ' already shown the child is a Band. Subreports, pivots and
                                ' cross-tabs on its sub-bands are handled one level deep.
                                For intSub As Integer = 0 To DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands.Count - 1
                                    For intSubBand As Integer = 0 To DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls.Count - 1
                                        If TypeOf (DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRSubreport Then
                                            ' In this mode a view is fetched for each subreport
                                            ' call.
                                            SetSR(CType(DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand), XRReports.XRSubreport),
                                          Type,
                                          RunInfo.ReturnView(), ComponentList)
                                        End If
                                        If TypeOf (DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRPivotGrid Then
                                            Dim RepItem As XRReports.XRPivotGrid = DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand)
                                            RepItem.DataSource = ReportDataSet
                                            RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                                        End If
                                        If TypeOf (DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand)) Is XRReports.XRCrossTab Then
                                            Dim RepItem As XRReports.XRCrossTab = DirectCast(Report.Bands(intBand).Controls(intControl), XRReports.Band).SubBands(intSub).Controls(intSubBand)
                                            RepItem.DataSource = ReportDataSet
                                        End If
                                    Next
                                Next
                            End If

                            ' Pivots and cross-tabs placed directly on a band are bound the same
                            ' way, with no fixed table in this mode.
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRPivotGrid Then
                                Dim RepItem As XRReports.XRPivotGrid = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                                RepItem.DataMember = GetDataMember(ComponentList, "Pivot", RepItem.Name)
                            End If
                            If TypeOf (Report.Bands(intBand).Controls(intControl)) Is XRReports.XRCrossTab Then
                                Dim RepItem As XRReports.XRCrossTab = Report.Bands(intBand).Controls(intControl)
                                RepItem.DataSource = ReportDataSet
                            End If
                        Next
                    Next
                Case Else
                    ' An unrecognised Type clears the report's member and rebinds no charts,
                    ' pivots or cross-tabs in this step; only the earlier passes have touched
                    ' them.
                    Report.DataMember = ""
            End Select

            ' Restores the binding cleared earlier for every mode except Multi. The comparison
            ' ignores case, so "multi" also leaves the report unbound.
            If Type <> "Multi" Then Report.DataSource = ReportDataSet

        Catch ex As Exception
            ' Any exception not handled by the inner Try blocks ends the routine here after
            ' logging. Bindings already made are not undone, so the report can be left partly
            ' rebound, and the caller is not told of the failure.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error updating Report Datasources. " & ex.Message, False, "", "Error", 3190, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

#End Region

End Class
