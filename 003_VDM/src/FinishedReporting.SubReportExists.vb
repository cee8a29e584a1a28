' Searches a DevExpress report's band tree for a subreport control whose name matches the link
' name that SRLinkName builds from the current view and a given name. It answers True on the first
' hit and False otherwise. SRExists walks the report's own bands and, one level deeper, the bands
' inside each detail report band. It looks both at each band's direct controls and at the controls
' of its sub-bands. Because Option Compare Text sits on this line, every "=" comparison of names
' in the file is textual, so names that differ only in letter case count as the same subreport.
Option Compare Text


Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.XtraTreeList.Nodes
Imports FR = FinishedReportModels.FinishedReportDTO
Imports DTO = FinishedReportModels.FinishedReportDataSetDTO
Imports DataModels

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Returns True when any XRSubreport reachable through the bands searched below has a Name
    ''' equal to SRLinkName(CurrentReport, Name). If every loop finishes without a match, control
    ''' reaches End Function and the Boolean default False is returned; a report with no controls
    ''' gives False the same way. SRLinkName is called again at each comparison rather than once up
    ''' front, so it runs once for every subreport examined.
    ''' </summary>
    Private Function SRExists(Report As XtraReport, Name As String, CurrentReport As ViewInfo) As Boolean
        ' Each top-level child of the report is either one of the nine band kinds tested next, or
        ' a DetailReportBand that is descended into, or something else that is skipped entirely.
        For i = 0 To Report.Controls.Count - 1
            ' Or evaluates all nine TypeOf tests, and the branch is taken when the child is any
            ' one of the listed band kinds. DetailReportBand is not in the list, so it falls to
            ' the Else part further down.
            If TypeOf Report.Controls(i) Is ReportHeaderBand Or TypeOf Report.Controls(i) Is PageHeaderBand Or TypeOf Report.Controls(i) Is PageFooterBand Or TypeOf Report.Controls(i) Is BottomMarginBand Or TypeOf Report.Controls(i) Is DetailBand Or TypeOf Report.Controls(i) Is TopMarginBand Or TypeOf Report.Controls(i) Is ReportFooterBand Or TypeOf Report.Controls(i) Is GroupHeaderBand Or TypeOf Report.Controls(i) Is GroupFooterBand Then
                ' Each ElseIf below repeats the same two-loop scan for one band kind. The CType
                ' cast is needed only to reach SubBands; j walks the sub-bands while x walks each
                ' sub-band's controls. The band's own direct controls are not scanned here but
                ' once, after End If, for every kind.
                If TypeOf Report.Controls(i) Is DetailBand Then
                    'detail band
                    For j = 0 To CType(Report.Controls(i), DetailBand).SubBands.Count - 1
                        ' For example, a detail band whose second sub-band holds an XRSubreport as
                        ' its first control is found at j = 1, x = 0, and the method returns at
                        ' once without visiting the remaining sub-bands or bands.
                        For x = 0 To CType(Report.Controls(i), DetailBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), DetailBand).SubBands(j).Controls(x) Is XRSubreport Then
                                ' Only the Name is matched; neither the subreport's source nor its
                                ' position is examined, so the first subreport with the right name
                                ' settles the answer. Controls of other types never reach this
                                ' test, even if they carry the same name.
                                If CType(Report.Controls(i), DetailBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If

                            End If

                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is ReportHeaderBand Then
                    'report header
                    For j = 0 To CType(Report.Controls(i), ReportHeaderBand).SubBands.Count - 1
                        ' The report header's sub-bands get the same scan; a subreport placed
                        ' directly on the header itself is caught by the shared loop after End If.
                        For x = 0 To CType(Report.Controls(i), ReportHeaderBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), ReportHeaderBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), ReportHeaderBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is PageHeaderBand Then
                    'page header
                    For j = 0 To CType(Report.Controls(i), PageHeaderBand).SubBands.Count - 1
                        ' Page header and page footer bands are searched just like body bands, so
                        ' where the subreport would print makes no difference to the answer.
                        For x = 0 To CType(Report.Controls(i), PageHeaderBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), PageHeaderBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), PageHeaderBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is PageFooterBand Then
                    'page footer
                    For j = 0 To CType(Report.Controls(i), PageFooterBand).SubBands.Count - 1
                        ' The page footer's sub-bands are scanned here; its own controls wait for
                        ' the shared loop below.
                        For x = 0 To CType(Report.Controls(i), PageFooterBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), PageFooterBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), PageFooterBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is BottomMarginBand Then
                    'bottom margin
                    For j = 0 To CType(Report.Controls(i), BottomMarginBand).SubBands.Count - 1
                        ' Margin bands are included as well, so a subreport placed in a sub-band
                        ' of the top or bottom margin also counts as existing.
                        For x = 0 To CType(Report.Controls(i), BottomMarginBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), BottomMarginBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), BottomMarginBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is ReportFooterBand Then
                    ' The report footer follows the same two-loop pattern: sub-band index j, then
                    ' control index x within that sub-band.
                    For j = 0 To CType(Report.Controls(i), ReportFooterBand).SubBands.Count - 1
                        For x = 0 To CType(Report.Controls(i), ReportFooterBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), ReportFooterBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), ReportFooterBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is GroupHeaderBand Then
                    ' A report can hold several GroupHeaderBand children. The outer loop visits
                    ' each one separately, and this branch scans the sub-bands of whichever one is
                    ' current.
                    For j = 0 To CType(Report.Controls(i), GroupHeaderBand).SubBands.Count - 1
                        For x = 0 To CType(Report.Controls(i), GroupHeaderBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), GroupHeaderBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), GroupHeaderBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is GroupFooterBand Then
                    ' Group footers are handled the same way as group headers: one pass per footer
                    ' band, over all of its sub-bands.
                    For j = 0 To CType(Report.Controls(i), GroupFooterBand).SubBands.Count - 1
                        For x = 0 To CType(Report.Controls(i), GroupFooterBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), GroupFooterBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), GroupFooterBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next
                ElseIf TypeOf Report.Controls(i) Is TopMarginBand Then
                    ' TopMarginBand is tested last in this chain although it appears sixth in the
                    ' condition above. The order does not change the result, because no two of
                    ' these branches match the same band.
                    For j = 0 To CType(Report.Controls(i), TopMarginBand).SubBands.Count - 1
                        For x = 0 To CType(Report.Controls(i), TopMarginBand).SubBands(j).Controls.Count - 1
                            If TypeOf CType(Report.Controls(i), TopMarginBand).SubBands(j).Controls(x) Is XRSubreport Then
                                If CType(Report.Controls(i), TopMarginBand).SubBands(j).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                                    Return True
                                End If
                            End If
                        Next
                    Next

                End If
                ' This shared step runs for every band kind at the top level. The band's direct
                ' controls are searched after its sub-bands, so a subreport placed straight on the
                ' band is found here. A band with no sub-bands skips the branch loops above
                ' entirely and relies on this loop alone.
                For x = 0 To Report.Controls(i).Controls.Count - 1
                    If TypeOf Report.Controls(i).Controls(x) Is XRSubreport Then
                        If Report.Controls(i).Controls(x).Name = SRLinkName(CurrentReport, Name) Then
                            Return True
                        End If
                    End If
                Next
            Else
                ' Outside the nine band kinds, only a DetailReportBand is descended into; any
                ' other child at this level is passed over. Its child bands of the nine kinds are
                ' searched, but a DetailReportBand nested inside it is not. The search therefore
                ' reaches at most two band levels below the report.
                If TypeOf Report.Controls(i) Is DetailReportBand Then
                    ' Here x indexes the children of the detail report band, not controls, so the
                    ' sub-band loops further down need a separate index.
                    For x = 0 To Report.Controls(i).Controls.Count - 1
                        ' This is the same nine-kind test one level down, applied to each child of
                        ' the detail report band. A child of any other type is skipped without
                        ' scanning.
                        If TypeOf Report.Controls(i).Controls(x) Is ReportHeaderBand Or TypeOf Report.Controls(i).Controls(x) Is PageHeaderBand Or TypeOf Report.Controls(i).Controls(x) Is PageFooterBand Or TypeOf Report.Controls(i).Controls(x) Is BottomMarginBand Or TypeOf Report.Controls(i).Controls(x) Is DetailBand Or TypeOf Report.Controls(i).Controls(x) Is TopMarginBand Or TypeOf Report.Controls(i).Controls(x) Is ReportFooterBand Or TypeOf Report.Controls(i).Controls(x) Is GroupHeaderBand Or TypeOf Report.Controls(i).Controls(x) Is GroupFooterBand Then
                            ' Unlike the top level, each child band's direct controls are scanned
                            ' first, before its sub-bands, so a subreport sitting directly on the
                            ' band ends the search earliest.
                            For y = 0 To Report.Controls(i).Controls(x).Controls.Count - 1
                                If TypeOf Report.Controls(i).Controls(x).Controls(y) Is XRSubreport Then
                                    If Report.Controls(i).Controls(x).Controls(y).Name = SRLinkName(CurrentReport, Name) Then
                                        Return True
                                    End If
                                End If
                            Next

                            ' The sub-band scans below mirror the top-level ones. They use z for
                            ' the control index because x still holds the child band's position
                            ' within the detail report band.
                            If TypeOf Report.Controls(i).Controls(x) Is DetailBand Then
                                'detail band
                                For j = 0 To CType(Report.Controls(i).Controls(x), DetailBand).SubBands.Count - 1
                                    ' For example, take a detail report band at report index 3
                                    ' whose DetailBand is its child 0, with sub-band 0 holding a
                                    ' matching subreport at control index 2. The hit occurs at i =
                                    ' 3, x = 0, j = 0, z = 2.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), DetailBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), DetailBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), DetailBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If

                                        End If

                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is ReportHeaderBand Then
                                'report header
                                For j = 0 To CType(Report.Controls(i).Controls(x), ReportHeaderBand).SubBands.Count - 1
                                    ' The report header inside a detail report band is the header
                                    ' of that nested report, and its sub-bands are scanned in the
                                    ' same way as the top-level report header's.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), ReportHeaderBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), ReportHeaderBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), ReportHeaderBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is PageHeaderBand Then
                                'pageheader
                                For j = 0 To CType(Report.Controls(i).Controls(x), PageHeaderBand).SubBands.Count - 1
                                    ' This is the page header child of the detail report band.
                                    ' Sub-band index j and control index z follow the same pattern
                                    ' as the detail branch above.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), PageHeaderBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), PageHeaderBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), PageHeaderBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is PageFooterBand Then
                                'pagefooter
                                For j = 0 To CType(Report.Controls(i).Controls(x), PageFooterBand).SubBands.Count - 1
                                    ' The page footer child's sub-bands are scanned here under the
                                    ' same rule: the name must match, and the control must be an
                                    ' XRSubreport.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), PageFooterBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), PageFooterBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), PageFooterBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is BottomMarginBand Then
                                'bottom margin
                                For j = 0 To CType(Report.Controls(i).Controls(x), BottomMarginBand).SubBands.Count - 1
                                    ' The nested bottom margin's sub-bands are included, just as
                                    ' margin bands are at the top level.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), BottomMarginBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), BottomMarginBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), BottomMarginBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is ReportFooterBand Then
                                'report footer
                                For j = 0 To CType(Report.Controls(i).Controls(x), ReportFooterBand).SubBands.Count - 1
                                    ' The report footer of the nested report is scanned sub-band
                                    ' by sub-band, and the first matching subreport ends the
                                    ' search.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), ReportFooterBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), ReportFooterBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), ReportFooterBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is GroupHeaderBand Then
                                'group header
                                For j = 0 To CType(Report.Controls(i).Controls(x), GroupHeaderBand).SubBands.Count - 1
                                    ' If a detail report band has several group headers, the x
                                    ' loop visits each in turn, and this branch scans all
                                    ' sub-bands of the current one.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), GroupHeaderBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), GroupHeaderBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), GroupHeaderBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is GroupFooterBand Then
                                'group footer
                                For j = 0 To CType(Report.Controls(i).Controls(x), GroupFooterBand).SubBands.Count - 1
                                    ' Group footers inside the detail report band get the same
                                    ' treatment as the group headers.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), GroupFooterBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), GroupFooterBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), GroupFooterBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            ElseIf TypeOf Report.Controls(i).Controls(x) Is TopMarginBand Then
                                'top margin
                                For j = 0 To CType(Report.Controls(i).Controls(x), TopMarginBand).SubBands.Count - 1
                                    ' The nested top margin is tested last in this chain, and
                                    ' again the order has no effect on the result.
                                    For z = 0 To CType(Report.Controls(i).Controls(x), TopMarginBand).SubBands(j).Controls.Count - 1
                                        If TypeOf CType(Report.Controls(i).Controls(x), TopMarginBand).SubBands(j).Controls(z) Is XRSubreport Then
                                            If CType(Report.Controls(i).Controls(x), TopMarginBand).SubBands(j).Controls(z).Name = SRLinkName(CurrentReport, Name) Then
                                                Return True
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                            ' After this pass the x loop moves on to the next child of the detail
                            ' report band. When every child has been visited, the outer i loop
                            ' continues with the next top-level control of the report.
                            For y = 0 To Report.Controls(i).Controls(x).Controls.Count - 1
                                If TypeOf Report.Controls(i).Controls(x).Controls(y) Is XRSubreport Then
                                    ' Returning from inside the nested loops ends the whole search
                                    ' immediately, so the remaining children and top-level
                                    ' controls are never visited once a match is found.
                                    If Report.Controls(i).Controls(x).Controls(y).Name = SRLinkName(CurrentReport, Name) Then
                                        Return True
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        Next
    End Function

End Class
