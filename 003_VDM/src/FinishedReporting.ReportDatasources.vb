' Rebinds a loaded DevExpress report and all its data-bound parts to one DataSet: calculated
' fields, formatting rules, detail report bands, charts, pivot grids, cross tabs and subreports.
' UpdateReportDatasources first walks the report and records each chart, pivot grid, cross tab and
' detail report band, with its name and design-time DataMember, in a ComponentInfo list. Later
' steps overwrite those DataMember values, so GetDataMember and SetSR are handed this list. After
' that it hands every subreport to SetSR and rebinds the remaining components in a way chosen by
' the Type string. Option Compare Text makes every string comparison here case-insensitive,
' including Select Case Type, palette names, column names and the DataType name check.
Option Compare Text

Imports DevExpress.XtraReports.UI

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Type selects the binding mode: "Details" or "Summary" also names the table the report body
    ''' binds to, "Multi" leaves the report body unbound, and any other value clears the report's
    ''' DataMember. CurrentReport is used only to pass on to SetSR. Everything runs inside one Try,
    ''' so the first uncaught exception stops the remaining steps; components rebound before that
    ''' point keep their new binding.
    ''' </summary>
    Public Sub UpdateReportDatasources(ReportDataSet As DataSet, Type As String, Report As XtraReport, CurrentReport As ViewInfo)
        Try
            ' The namespace is set on the caller's DataSet object itself, not on a copy, so the
            ' change is still there after the method returns.
            ReportDataSet.Namespace = "VDMData"
            ' Assigned before any other step, so SubReportDataset refers to this DataSet even if a
            ' later step throws.
            SubReportDataset = ReportDataSet
            ' Each ComponentInfo holds a kind string ("DetailBand", "Pivot", "CrossTab" or
            ' "Chart"), the component name and its DataMember as it was before this method changed
            ' it. Every GetDataMember and SetSR call below receives this list.
            Dim cis As New List(Of ComponentInfo)
            ' Calculated fields are bound here and bound again after the collection passes. The
            ' second assignment is the one in effect when the chart fallback later reads their
            ' DataMember.
            For xi = 0 To Report.CalculatedFields.Count - 1
                Report.CalculatedFields(xi).DataSource = ReportDataSet
            Next
            ' First collection pass. It looks only at the report's own top-level Controls, so a
            ' chart, pivot or cross tab placed inside a band is not seen here.
            For xi = 0 To Report.Controls.Count - 1
                Dim ci As New ComponentInfo
                ' The For upper bound is evaluated once, when the loop starts. This re-check ends
                ' the loop early if the collection has shrunk since then.
                If xi >= Report.Controls.Count Then Exit For
                ' A detail report band's DataMember is recorded under the kind "DetailBand" before
                ' anything rebinds it.
                If TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.DetailReportBand Then
                    Dim dra As DevExpress.XtraReports.UI.DetailReportBand = Report.Controls(xi)
                    ci.Type = "DetailBand"
                    ci.Name = dra.Name
                    ci.Member = dra.DataMember
                    cis.Add(ci)
                End If
                If TypeOf Report.Controls(xi) Is XRPivotGrid Then
                    Dim pvg As XRPivotGrid = Report.Controls(xi)
                    ci.Type = "Pivot"
                    ci.Name = pvg.Name
                    ci.Member = pvg.DataMember
                    cis.Add(ci)
                End If
                If TypeOf Report.Controls(xi) Is XRCrossTab Then
                    Dim ctab As XRCrossTab = Report.Controls(xi)
                    ci.Type = "CrossTab"
                    ci.Name = ctab.Name
                    ci.Member = ctab.DataMember
                    cis.Add(ci)
                End If
                If TypeOf Report.Controls(xi) Is XRChart Then
                    Dim crt As XRChart = Report.Controls(xi)
                    ci.Type = "Chart"
                    ci.Name = crt.Name
                    ci.Member = crt.DataMember
                    cis.Add(ci)
                End If
            Next
            ' Second collection pass, over controls placed inside bands. Charts, pivots and cross
            ' tabs are recorded here, and chart DateTime arguments get matching column types before
            ' any chart is bound.
            For xi = 0 To Report.Bands.Count - 1
                ' Each band's direct controls are scanned. Controls inside sub-bands are not
                ' visited in this pass.
                For xc = 0 To Report.Bands(xi).Controls.Count - 1
                    If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRChart Then
                        ' The Try covers one chart only. An exception in the DateTime conversion
                        ' ends the work on that chart but lets the scan go on to the band's other
                        ' controls.
                        Try
                            Dim crt As DevExpress.XtraReports.UI.XRChart = Report.Bands(xi).Controls(xc)
                            Dim ci As New ComponentInfo
                            ci.Type = "Chart"
                            ci.Name = crt.Name
                            ci.Member = crt.DataMember
                            cis.Add(ci)
                            For seriesid = 0 To crt.Series.Count - 1
                                ' Every table is searched, not just the first match. If series 0
                                ' uses argument "Month" with a DateTime scale, and both "Details"
                                ' and "Summary" have a "Month" column, each of those columns that
                                ' is not already DateTime gets its type set.
                                For Each dt As DataTable In ReportDataSet.Tables
                                    For Each dc As DataColumn In dt.Columns
                                        If crt.Series(seriesid).ArgumentDataMember = dc.ColumnName Then
                                            Dim axtype = crt.Series(seriesid).ArgumentScaleType
                                            If axtype = DevExpress.XtraCharts.ScaleType.DateTime Then
                                                ' DataColumn.DataType can only be changed while the
                                                ' table holds no rows. If the table already holds
                                                ' rows, the exception is caught just below, and the
                                                ' chart has already been added to cis, so
                                                ' GetDataMember still finds it. The type is compared by
                                                ' its full name string, so a column already typed as
                                                ' DateTime is left alone.
                                                If Not dc.DataType.ToString = "System.DateTime" Then dc.DataType = GetType(Date)
                                            End If
                                        End If
                                    Next
                                Next
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                    ' The pivot is recorded and then bound at once. Because the entry is added
                    ' just before the lookup, GetDataMember receives a cis that already holds this
                    ' pivot's original member.
                    If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                        Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).Controls(xc)
                        cis.Add(New ComponentInfo With {.Type = "Pivot", .Name = pvg.Name, .Member = pvg.DataMember})
                        ' In the "Details" and "Summary" modes, the member set here for a pivot
                        ' placed directly in a band is later replaced by the fixed table name.
                        pvg.DataSource = ReportDataSet
                        pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                    End If
                    ' Cross tabs follow the same record-then-lookup order as pivots. "Details" and
                    ' "Summary" later overwrite this DataMember, while "Multi" keeps it.
                    If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRCrossTab Then
                        Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).Controls(xc)
                        cis.Add(New ComponentInfo With {.Type = "CrossTab", .Name = ctab.Name, .Member = ctab.DataMember})
                        ctab.DataSource = ReportDataSet
                        ctab.DataMember = GetDataMember(cis, "CrossTab", ctab.Name)
                    End If
                Next
            Next
            ' The report body is unbound while subreports are set up. The last step reassigns
            ' ReportDataSet for every Type except "Multi", whose case also sets the report body to
            ' Nothing.
            Report.DataSource = Nothing
            ' Formatting rules get the same DataSet so that they resolve fields against the new
            ' data.
            For xi = 0 To Report.FormattingRuleSheet.Count - 1
                Report.FormattingRuleSheet(xi).DataSource = ReportDataSet
            Next
            ' Second binding of the calculated fields, now after the collection passes and before
            ' the mode-specific binding reads CalculatedFields(c).DataMember.
            For xi = 0 To Report.CalculatedFields.Count - 1
                Report.CalculatedFields(xi).DataSource = ReportDataSet
            Next
            ' Subreport pass. It finds every XRSubreport on a top-level band, on that band's
            ' sub-bands, and on bands nested one level inside a detail report band, and passes
            ' each one to SetSR with Type, CurrentReport and cis.
            For xi = 0 To Report.Controls.Count - 1
                ' This covers nine band kinds. DetailReportBand is not in the list, because it
                ' holds bands rather than plain controls, and it is handled by the ElseIf further
                ' down.
                If TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.ReportHeaderBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.PageHeaderBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.PageFooterBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.BottomMarginBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.DetailBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.TopMarginBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.ReportFooterBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.GroupHeaderBand Or TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.GroupFooterBand Then
                    ' Each branch does the same thing for its band kind: it casts the band, walks
                    ' each sub-band's controls and passes any XRSubreport to SetSR. Only the cast
                    ' type differs between branches.
                    If TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.DetailBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.ReportHeaderBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportHeaderBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportHeaderBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportHeaderBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportHeaderBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.PageHeaderBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageHeaderBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageHeaderBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageHeaderBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageHeaderBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.PageFooterBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageFooterBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageFooterBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageFooterBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.PageFooterBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.BottomMarginBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.BottomMarginBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.BottomMarginBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.BottomMarginBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.BottomMarginBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.ReportFooterBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportFooterBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportFooterBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportFooterBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.ReportFooterBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.GroupHeaderBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupHeaderBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupHeaderBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupHeaderBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupHeaderBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.GroupFooterBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupFooterBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupFooterBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupFooterBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.GroupFooterBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.TopMarginBand Then
                        For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.TopMarginBand).SubBands.Count - 1
                            For w = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.TopMarginBand).SubBands(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.TopMarginBand).SubBands(q).Controls(w) Is DevExpress.XtraReports.UI.XRSubreport Then
                                    SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.TopMarginBand).SubBands(q).Controls(w), Type, CurrentReport, cis)
                                End If
                            Next
                        Next
                    End If
                    ' After the sub-bands, the band's own direct children are scanned as well. A
                    ' subreport on the band and another on one of its sub-bands are therefore both
                    ' handed to SetSR.
                    For q = 0 To Report.Controls(xi).Controls.Count - 1
                        If TypeOf Report.Controls(xi).Controls(q) Is DevExpress.XtraReports.UI.XRSubreport Then SetSR(Report.Controls(xi).Controls(q), Type, CurrentReport, cis)
                    Next
                ElseIf TypeOf Report.Controls(xi) Is DevExpress.XtraReports.UI.DetailReportBand Then
                    ' Inside a detail report band, only the direct controls of its child bands are
                    ' visited here; their sub-bands are reached later in the "Multi" case only. As
                    ' well as subreports, pivots and cross tabs found here get the DataSet.
                    For q = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls.Count - 1
                        If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.ReportHeaderBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.PageHeaderBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.PageFooterBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.BottomMarginBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.DetailBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.TopMarginBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.ReportFooterBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.GroupHeaderBand Or TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q) Is DevExpress.XtraReports.UI.GroupFooterBand Then
                            For u = 0 To CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls.Count - 1
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u) Is DevExpress.XtraReports.UI.XRSubreport Then SetSR(CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u), Type, CurrentReport, cis)
                                ' A pivot here gets its DataMember from the cis lookup.
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                    Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u)
                                    pvg.DataSource = ReportDataSet
                                    pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                                End If
                                ' A cross tab here only gets the DataSet. Its DataMember is left
                                ' as designed.
                                If TypeOf CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u) Is DevExpress.XtraReports.UI.XRCrossTab Then CType(CType(Report.Controls(xi), DevExpress.XtraReports.UI.DetailReportBand).Controls(q).Controls(u), DevExpress.XtraReports.UI.XRCrossTab).DataSource = ReportDataSet
                            Next
                        End If
                    Next
                End If
            Next
            ' With Option Compare Text, a Type of "details" or "SUMMARY" still matches these
            ' cases.
            Select Case Type
                ' "Details" mode: the report body binds to the table named "Details". Each chart
                ' then gets a DataMember, and pivots and cross tabs placed directly in bands are
                ' forced onto "Details".
                Case "Details"
                    Report.DataSource = ReportDataSet
                    ' Report.DataMember is the Type string itself, so the body reads the
                    ' ReportDataSet table of that name.
                    Report.DataMember = Type
                    ' Report.Bands is walked again here. Each band is first bound (when it is a
                    ' detail report band), then its direct controls, then its sub-band controls.
                    For xi = 0 To Report.Bands.Count - 1
                        If TypeOf Report.Bands(xi) Is DevExpress.XtraReports.UI.DetailReportBand Then
                            Dim dr As DevExpress.XtraReports.UI.DetailReportBand = Report.Bands(xi)
                            Try
                                ' A failure binding one detail report band is swallowed, so that
                                ' band's controls are still processed.
                                dr.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If
                        ' Charts are bound only in this mode-specific pass, after cis is complete.
                        ' That way GetDataMember sees the entry recorded for the chart during the
                        ' second collection pass.
                        For xc = 0 To Report.Bands(xi).Controls.Count - 1
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRChart Then
                                Try
                                    Dim crt As DevExpress.XtraReports.UI.XRChart = Report.Bands(xi).Controls(xc)
                                    crt.DataSource = ReportDataSet
                                    crt.DataMember = GetDataMember(cis, "Chart", crt.Name)
                                    ' When CheckChartVersion returns True for RunInfo.ReturnView,
                                    ' a chart whose palette is named "Default" (in any letter
                                    ' case) is switched to "Office". Charts with any other palette
                                    ' keep it.
                                    If CheckChartVersion(RunInfo.ReturnView) Then
                                        If crt.PaletteName = "Default" Then
                                            crt.PaletteName = "Office"
                                        End If
                                    End If
                                    ' Every series is bound to the DataSet. The DataMember
                                    ' fallback runs only while the chart's DataMember is still
                                    ' empty. Once one series has supplied a table name, later
                                    ' series skip the fallback.
                                    For xcs = 0 To crt.Series.Count - 1
                                        crt.Series(xcs).DataSource = ReportDataSet
                                        ' Fallback order: first a calculated field named like the
                                        ' series' argument member, then the first table holding a
                                        ' column of that name, and finally "Details". For example,
                                        ' argument "orderdate" with no such calculated field and a
                                        ' "Details" column "OrderDate" gives DataMember "Details",
                                        ' because the match ignores case.
                                        If crt.DataMember = "" Then
                                            Dim keepgoing As Boolean = False
                                            For c = 0 To Report.CalculatedFields.Count - 1
                                                ' When the matched calculated field's own DataMember
                                                ' is empty, the chart's DataMember stays empty.
                                                ' keepgoing still skips the table scan, so the next
                                                ' series tries again.
                                                If crt.Series(xcs).ArgumentDataMember = Report.CalculatedFields.Item(c).Name Then
                                                    crt.DataMember = Report.CalculatedFields.Item(c).DataMember
                                                    keepgoing = True
                                                    Exit For
                                                End If
                                            Next
                                            If keepgoing = False Then
                                                ' The table scan stops at the first table holding
                                                ' a matching column. For example, if both "Details"
                                                ' and "Summary" have a "Region" column, DataMember
                                                ' ends as "Details".
                                                For th = 0 To ReportDataSet.Tables.Count - 1
                                                    For Each dc As DataColumn In ReportDataSet.Tables(th).Columns
                                                        ' Option Compare Text makes this column-name match
                                                        ' case-insensitive.
                                                        If crt.Series(xcs).ArgumentDataMember = dc.ColumnName Then
                                                            crt.DataMember = ReportDataSet.Tables(th).TableName
                                                            keepgoing = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    If keepgoing Then Exit For
                                                Next
                                            End If
                                            ' The "Details" default applies only when the chart
                                            ' has no SeriesDataMember. A chart that has one keeps
                                            ' an empty DataMember for this series.
                                            If keepgoing = False Then
                                                If crt.SeriesDataMember = "" Then
                                                    crt.DataMember = "Details"
                                                End If
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                End Try
                            End If
                            ' Pivots placed directly in a band are forced onto "Details",
                            ' replacing whatever the second collection pass set from
                            ' GetDataMember.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).Controls(xc)
                                pvg.DataSource = ReportDataSet
                                pvg.DataMember = "Details"
                            End If
                            ' Cross tabs placed directly in a band are likewise forced onto
                            ' "Details".
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).Controls(xc)
                                ctab.DataSource = ReportDataSet
                                ctab.DataMember = "Details"
                            End If
                        Next
                        ' Sub-band contents are treated differently from direct band controls.
                        ' Pivots here take their member from the cis lookup, and cross tabs get
                        ' only the DataSet and keep their designed DataMember.
                        For xc = 0 To Report.Bands(xi).SubBands.Count - 1
                            For sba = 0 To Report.Bands(xi).SubBands(xc).Controls.Count - 1
                                If TypeOf Report.Bands(xi).SubBands(xc).Controls(sba) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                    Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).SubBands(xc).Controls(sba)
                                    pvg.DataSource = ReportDataSet
                                    pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                                End If
                                If TypeOf Report.Bands(xi).SubBands(xc).Controls(sba) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                    Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).SubBands(xc).Controls(sba)
                                    ctab.DataSource = ReportDataSet
                                End If
                            Next
                        Next
                    Next
                ' "Summary" mode repeats the "Details" logic with "Summary" in three places: as
                ' the report member, as the final chart fallback, and as the forced member for
                ' pivots and cross tabs placed directly in bands.
                Case "Summary"
                    Report.DataSource = ReportDataSet
                    ' Report.DataMember becomes "Summary", so the body reads the ReportDataSet
                    ' table of that name.
                    Report.DataMember = Type
                    For xi = 0 To Report.Bands.Count - 1
                        If TypeOf Report.Bands(xi) Is DevExpress.XtraReports.UI.DetailReportBand Then
                            Dim dr As DevExpress.XtraReports.UI.DetailReportBand = Report.Bands(xi)
                            Try
                                dr.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If
                        For xc = 0 To Report.Bands(xi).Controls.Count - 1
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRChart Then
                                Try
                                    Dim crt As DevExpress.XtraReports.UI.XRChart = Report.Bands(xi).Controls(xc)
                                    crt.DataSource = ReportDataSet
                                    ' The first choice is the member GetDataMember returns from
                                    ' cis. The calculated-field and column fallbacks below run
                                    ' only when it is empty.
                                    crt.DataMember = GetDataMember(cis, "Chart", crt.Name)
                                    If CheckChartVersion(RunInfo.ReturnView) Then
                                        If crt.PaletteName = "Default" Then
                                            crt.PaletteName = "Office"
                                        End If
                                    End If
                                    For xcs = 0 To crt.Series.Count - 1
                                        crt.Series.Item(xcs).DataSource = ReportDataSet
                                        If crt.DataMember = "" Then
                                            Dim keepgoing As Boolean = False
                                            For c = 0 To Report.CalculatedFields.Count - 1
                                                If crt.Series.Item(xcs).ArgumentDataMember = Report.CalculatedFields.Item(c).Name Then
                                                    crt.DataMember = Report.CalculatedFields.Item(c).DataMember
                                                    keepgoing = True
                                                    Exit For
                                                End If
                                            Next
                                            If keepgoing = False Then
                                                ' As in "Details" mode, the table scan stops at the
                                                ' first table whose column matches the series'
                                                ' argument member.
                                                For th = 0 To ReportDataSet.Tables.Count - 1
                                                    For Each dc As DataColumn In ReportDataSet.Tables(th).Columns
                                                        If crt.Series.Item(xcs).ArgumentDataMember = dc.ColumnName Then
                                                            crt.DataMember = ReportDataSet.Tables(th).TableName
                                                            keepgoing = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    If keepgoing Then Exit For
                                                Next
                                            End If
                                            If keepgoing = False Then
                                                If crt.SeriesDataMember = "" Then
                                                    ' The last resort here is "Summary". It is used only
                                                    ' when no calculated field or column matched and the
                                                    ' chart has no SeriesDataMember.
                                                    crt.DataMember = "Summary"
                                                End If
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                End Try
                            End If
                            ' Pivots placed directly in a band are forced onto "Summary",
                            ' overriding the member set during collection.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).Controls(xc)
                                pvg.DataSource = ReportDataSet
                                pvg.DataMember = "Summary"
                            End If
                            ' Cross tabs placed directly in a band are forced onto "Summary",
                            ' overriding the member set during collection.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).Controls(xc)
                                ctab.DataSource = ReportDataSet
                                ctab.DataMember = "Summary"
                            End If
                        Next
                        ' Sub-band pivots use the cis lookup. Sub-band cross tabs keep their
                        ' designed DataMember.
                        For xc = 0 To Report.Bands(xi).SubBands.Count - 1
                            For sba = 0 To Report.Bands(xi).SubBands(xc).Controls.Count - 1
                                If TypeOf Report.Bands(xi).SubBands(xc).Controls(sba) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                    Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).SubBands(xc).Controls(sba)
                                    pvg.DataSource = ReportDataSet
                                    pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                                End If
                                If TypeOf Report.Bands(xi).SubBands(xc).Controls(sba) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                    Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).SubBands(xc).Controls(sba)
                                    ctab.DataSource = ReportDataSet
                                End If
                            Next
                        Next
                    Next
                ' "Multi" mode leaves the report body unbound and forces no table name on
                ' anything. Pivots keep their member from the cis lookup, cross tabs keep their
                ' designed member, and charts use the same fallback chain with "Details" as the
                ' last resort.
                Case "Multi"
                    ' The report body stays Nothing because the final assignment is skipped for
                    ' "Multi". Only bands and controls carry data in this mode.
                    Report.DataSource = Nothing
                    For xi = 0 To Report.Bands.Count - 1
                        If TypeOf Report.Bands(xi) Is DevExpress.XtraReports.UI.DetailReportBand Then
                            Dim dr As DevExpress.XtraReports.UI.DetailReportBand = Report.Bands(xi)
                            Try
                                ' Exceptions while binding a detail report band are swallowed, as
                                ' in the other modes.
                                dr.DataSource = ReportDataSet
                            Catch ex As Exception
                            End Try
                        End If
                        For xc = 0 To Report.Bands(xi).Controls.Count - 1
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRChart Then
                                Try
                                    Dim crt As DevExpress.XtraReports.UI.XRChart = Report.Bands(xi).Controls(xc)
                                    crt.DataSource = ReportDataSet
                                    ' Charts are resolved exactly as in "Details" mode, including
                                    ' the palette switch and the per-series fallback.
                                    crt.DataMember = GetDataMember(cis, "Chart", crt.Name)
                                    If CheckChartVersion(RunInfo.ReturnView) Then
                                        If crt.PaletteName = "Default" Then
                                            crt.PaletteName = "Office"
                                        End If
                                    End If
                                    For xcs = 0 To crt.Series.Count - 1
                                        crt.Series.Item(xcs).DataSource = ReportDataSet
                                        ' Once one series has set a DataMember, later series skip
                                        ' this block. The chart's table is decided by the first
                                        ' series that yields a name.
                                        If crt.DataMember = "" Then
                                            Dim keepgoing As Boolean = False
                                            For c = 0 To Report.CalculatedFields.Count - 1
                                                If crt.Series.Item(xcs).ArgumentDataMember = Report.CalculatedFields.Item(c).Name Then
                                                    crt.DataMember = Report.CalculatedFields.Item(c).DataMember
                                                    keepgoing = True
                                                    Exit For
                                                End If
                                            Next
                                            If keepgoing = False Then
                                                For th = 0 To ReportDataSet.Tables.Count - 1
                                                    For Each dc As DataColumn In ReportDataSet.Tables(th).Columns
                                                        If crt.Series.Item(xcs).ArgumentDataMember = dc.ColumnName Then
                                                            crt.DataMember = ReportDataSet.Tables(th).TableName
                                                            keepgoing = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    If keepgoing Then Exit For
                                                Next
                                            End If
                                            If keepgoing = False Then
                                                If crt.SeriesDataMember = "" Then
                                                    ' Even in "Multi" mode the final fallback table name
                                                    ' is "Details".
                                                    crt.DataMember = "Details"
                                                End If
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                End Try
                            End If
                            ' A band's control is itself a band when the outer band is a detail
                            ' report band holding its own bands. Only the sub-bands of those
                            ' nested bands are searched here, because their direct controls were
                            ' already handled in the earlier subreport pass.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.ReportHeaderBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.PageHeaderBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.PageFooterBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.BottomMarginBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.DetailBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.TopMarginBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.ReportFooterBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.GroupHeaderBand Or TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.GroupFooterBand Then
                                ' For each sub-band control: subreports go to SetSR, pivots get
                                ' the DataSet and their looked-up member, and cross tabs get only
                                ' the DataSet.
                                For xcs = 0 To CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands.Count - 1
                                    For c = 0 To CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls.Count - 1
                                        If TypeOf CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c) Is DevExpress.XtraReports.UI.XRSubreport Then SetSR(CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c), Type, CurrentReport, cis)
                                        If TypeOf CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                            Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c)
                                            pvg.DataSource = ReportDataSet
                                            pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                                        End If
                                        If TypeOf CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                            Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = CType(Report.Bands(xi).Controls(xc), DevExpress.XtraReports.UI.Band).SubBands(xcs).Controls(c)
                                            ctab.DataSource = ReportDataSet
                                        End If
                                    Next
                                Next
                            End If
                            ' Pivots placed directly in a band keep the member from the cis lookup
                            ' rather than a forced table name.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim pvg As DevExpress.XtraReports.UI.XRPivotGrid = Report.Bands(xi).Controls(xc)
                                pvg.DataSource = ReportDataSet
                                pvg.DataMember = GetDataMember(cis, "Pivot", pvg.Name)
                            End If
                            ' Cross tabs placed directly in a band get only the DataSet, so their
                            ' designed DataMember is kept.
                            If TypeOf Report.Bands(xi).Controls(xc) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                Dim ctab As DevExpress.XtraReports.UI.XRCrossTab = Report.Bands(xi).Controls(xc)
                                ctab.DataSource = ReportDataSet
                            End If
                        Next
                    Next
                ' Any other Type clears the report's DataMember. The final step then binds the
                ' report to the whole DataSet with no member selected.
                Case Else
                    Report.DataMember = ""
            End Select
            ' For "Details" and "Summary" this reassigns the same DataSet already set in the
            ' Select. Because of Option Compare Text, a Type of "multi" in any letter case also
            ' leaves the report unbound.
            If Not Type = "Multi" Then Report.DataSource = ReportDataSet
        Catch ex As Exception
            ' The exception is logged as a warning with code 9018 against the scheduler job's name
            ' and is not rethrown. The caller therefore continues with a report that may be only
            ' partly rebound.
            WriteLog(ProcessID, RunInfo.SchedulerJob.Job.JobName, "Error Updating Finished Report Datasources: " & ex.Message, False, "", "Warning", 9018, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
End Class
