' Rebuilds a subreport just before it prints, using layout text stored on a ViewInfo, and rebinds
' the result to a DataSet. The layout lines are written to a temporary .repx file, loaded into a
' new XtraReport and deleted, and the loaded report's bands, charts, pivot grids and cross tabs
' are then pointed at the DataSet according to the member name passed in. GetComponentMember
' supplies the pivot grid member for the formula-field case. Option Compare Text makes every =
' comparison and Select Case below ignore letter case.
Option Compare Text
Imports DevExpress.XtraReports.UI

Namespace PELLANIA
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Builds sub_report_X from the layout whose link matches subRpt's control name, binds it for
    ''' member tmp, and finally hands it to subRpt as its ReportSource.
    ''' </summary>
    Private Sub SubReport_BeforePrint(ByVal subRpt As XRSubreport, ByVal tmp As String, ByVal m_selectedItemX As ViewInfo, ByVal ds1 As DataSet, ByVal m_ComponentInfo As Object)
        Dim sub_report_X As New XtraReport
        Dim lnk As New SubReportLink
        Dim i As Integer = 0
        Dim j As Integer = 0

        ' Takes the first link whose SubReport equals the control's name; if none matches, lnk
        ' stays the newly constructed SubReportLink and the next loop compares against its default
        ' values.
        For i = 0 To m_selectedItemX.SubReportLinks.Count - 1
            If m_selectedItemX.SubReportLinks(i).SubReport = CType(subRpt, DevExpress.XtraReports.UI.XRControl).Name Then
                lnk = m_selectedItemX.SubReportLinks(i)
                Exit For
            End If
        Next

        ' Each SubReports entry named lnk.Report with at least one stored line is loaded into the
        ' same sub_report_X, so when several match, the later loads are applied to that one
        ' report.
        For i = 0 To m_selectedItemX.SubReports.Count - 1
            If CType(subRpt, DevExpress.XtraReports.UI.XRControl).Name = lnk.SubReport And m_selectedItemX.SubReports(i).Name = lnk.Report Then
                If m_selectedItemX.SubReports(i).Report.Count > 0 Then
                    ' The same path is built for writing, loading and Kill, so all three
                    ' expressions must change together; one stored string becomes one file line.
                    Dim writer As New System.IO.StreamWriter(AppPaths.AppData & HKImpGlobal.GWFolder & CStr(TempReportName) & ".repx")
                    For j = 0 To m_selectedItemX.SubReports(i).Report.Count - 1
                        writer.WriteLine(m_selectedItemX.SubReports(i).Report(j))
                    Next
                    writer.Close()
                    ' LoadLayout is run through DeserializationSettings.InvokeTrusted, the
                    ' DevExpress wrapper for loading a layout from a file.
                    DevExpress.Utils.DeserializationSettings.InvokeTrusted(New Action(Sub()
                                                                                          sub_report_X.LoadLayout(AppPaths.AppData & HKImpGlobal.GWFolder & CStr(TempReportName) & ".repx")
                                                                                      End Sub))

                    ' The temporary file is removed after loading; if nothing matched,
                    ' sub_report_X stays an empty report and is still assigned at the end.
                    Kill(AppPaths.AppData & HKImpGlobal.GWFolder & CStr(TempReportName) & ".repx")
                End If
            End If
        Next
        ' Calculated fields receive ds1 whatever tmp is, even when tmp matches none of the cases
        ' below.
        For i = 0 To sub_report_X.CalculatedFields.Count - 1
            Dim cf As DevExpress.XtraReports.UI.CalculatedField = sub_report_X.CalculatedFields(i)
            cf.DataSource = ds1
        Next

        ' With Option Compare Text, a tmp of "base" or "QRYFITTERS" also selects its case; any
        ' other value leaves the report's data source unset.
        Select Case tmp
            Case "Base"
                sub_report_X.DataSource = ds1
                sub_report_X.DataMember = tmp
                ' Only the direct controls of each band are visited here, so a chart or pivot grid
                ' placed inside a container control is not rebound in this case.
                For index As Integer = 0 To sub_report_X.Bands.Count - 1
                    If TypeOf sub_report_X.Bands(index) Is DetailReportBand Then
                        Dim dtrp As DevExpress.XtraReports.UI.DetailReportBand = sub_report_X.Bands(index)
                        ' Any exception from assigning the detail band's DataSource is swallowed
                        ' and the loop continues.
                        Try
                            dtrp.DataSource = ds1
                        Catch ex As Exception

                        End Try
                    End If

                    For j = 0 To sub_report_X.Bands(index).Controls.Count - 1
                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRChart Then
                            Try
                                Dim chrt As DevExpress.XtraReports.UI.XRChart
                                chrt = sub_report_X.Bands(index).Controls(j)
                                chrt.DataSource = ds1
                                For k As Integer = 0 To chrt.Series.Count - 1
                                    chrt.Series(k).DataSource = ds1
                                Next
                            Catch ex As Exception

                            End Try
                        End If

                        ' The member is fixed to "Base", the same table the report itself is bound
                        ' to.
                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                            Dim PVG As DevExpress.XtraReports.UI.XRPivotGrid
                            PVG = sub_report_X.Bands(index).Controls(j)
                            PVG.DataSource = ds1
                            PVG.DataMember = "Base"
                        End If

                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRCrossTab Then
                            Dim xrct As DevExpress.XtraReports.UI.XRCrossTab
                            xrct = sub_report_X.Bands(index).Controls(j)
                            xrct.DataSource = ds1
                            xrct.DataMember = "Base"
                        End If
                    Next
                Next
            ' Same binding as "Base", but the report, pivot grids and cross tabs use the
            ' "qryFitters" member.
            Case "qryFitters"
                sub_report_X.DataSource = ds1
                sub_report_X.DataMember = tmp
                For index As Integer = 0 To sub_report_X.Bands.Count - 1
                    If TypeOf sub_report_X.Bands(index) Is DetailReportBand Then
                        Dim dtrp As DevExpress.XtraReports.UI.DetailReportBand = sub_report_X.Bands(index)
                        Try
                            dtrp.DataSource = ds1
                        Catch ex As Exception

                        End Try
                    End If

                    For j = 0 To sub_report_X.Bands(index).Controls.Count - 1
                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRChart Then
                            Try
                                Dim chrt As DevExpress.XtraReports.UI.XRChart
                                chrt = sub_report_X.Bands(index).Controls(j)
                                chrt.DataSource = ds1
                                For k As Integer = 0 To chrt.Series.Count - 1
                                    chrt.Series(k).DataSource = ds1
                                Next
                            Catch ex As Exception

                            End Try
                        End If

                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                            Dim PVG As DevExpress.XtraReports.UI.XRPivotGrid
                            PVG = sub_report_X.Bands(index).Controls(j)
                            PVG.DataSource = ds1
                            PVG.DataMember = "qryFitters"
                        End If

                        If TypeOf sub_report_X.Bands(index).Controls(j) Is DevExpress.XtraReports.UI.XRCrossTab Then
                            Dim xrct As DevExpress.XtraReports.UI.XRCrossTab
                            xrct = sub_report_X.Bands(index).Controls(j)
                            xrct.DataSource = ds1
                            xrct.DataMember = "qryFitters"
                        End If
                    Next
                Next
            Case "XF$FormulaFields"
                ' The report-level source is cleared and no DataMember is set; only detail bands
                ' and nested controls receive ds1 in this case.
                sub_report_X.DataSource = Nothing
                For index As Integer = 0 To sub_report_X.Bands.Count - 1
                    If TypeOf sub_report_X.Bands(index) Is DetailReportBand Then
                        Dim dtrp As DevExpress.XtraReports.UI.DetailReportBand = sub_report_X.Bands(index)
                        Try
                            dtrp.DataSource = ds1
                        Catch ex As Exception

                        End Try
                    End If

                    For j = 0 To sub_report_X.Bands(index).Controls.Count - 1
                        ' This case searches one level deeper: the children of each band's
                        ' controls, not the band's direct controls.
                        For k As Integer = 0 To sub_report_X.Bands(index).Controls(j).Controls.Count - 1
                            If TypeOf sub_report_X.Bands(index).Controls(j).Controls(k) Is DevExpress.XtraReports.UI.XRChart Then
                                Try
                                    Dim chrt As DevExpress.XtraReports.UI.XRChart
                                    chrt = sub_report_X.Bands(index).Controls(j).Controls(k)
                                    chrt.DataSource = ds1
                                    For m As Integer = 0 To chrt.Series.Count - 1
                                        chrt.Series(m).DataSource = ds1
                                    Next
                                Catch ex As Exception

                                End Try
                            End If

                            If TypeOf sub_report_X.Bands(index).Controls(j).Controls(k) Is DevExpress.XtraReports.UI.XRPivotGrid Then
                                Dim PVG As DevExpress.XtraReports.UI.XRPivotGrid
                                PVG = sub_report_X.Bands(index).Controls(j).Controls(k)
                                PVG.DataSource = ds1
                                ' The member comes from the component list entry named like the
                                ' pivot grid, or "" if none; m_ComponentInfo must be a List(Of
                                ' ComponentInfo), because another type makes CType throw and
                                ' Nothing makes the lookup fail on Count.
                                PVG.DataMember = CStr(GetComponentMember(CType(m_ComponentInfo, List(Of FinishedReporting.ComponentInfo)), "XF$FormulaFields", PVG.Name))
                            End If

                            If TypeOf sub_report_X.Bands(index).Controls(j).Controls(k) Is DevExpress.XtraReports.UI.XRCrossTab Then
                                Dim xrct As DevExpress.XtraReports.UI.XRCrossTab
                                xrct = sub_report_X.Bands(index).Controls(j).Controls(k)
                                ' Cross tabs get only the DataSource here; their DataMember is
                                ' left as loaded from the layout.
                                xrct.DataSource = ds1
                            End If
                        Next
                    Next
                Next
        End Select

        ' subRpt is treated as a SubreportBase here, while the earlier checks used it as an
        ' XRControl for its Name.
        CType(subRpt, DevExpress.XtraReports.UI.SubreportBase).ReportSource = sub_report_X
    End Sub
    Private Function check_ALV(ctr_ As Object) As Boolean
        Dim crAssemblyVersion1 As New System.Version(ctr_.Dictionary.ToString())
        Dim crAssemblyVersion2 As New System.Version(9, 1, 0, 0)
        If crAssemblyVersion1 < crAssemblyVersion2 Then
            Return True
        End If
        Return False
    End Function

#Region "ComponentInfo"
    ''' <summary>
    ''' Returns the Member of the first entry whose Name equals strName, matched without regard to
    ''' case, or "" when none matches. With no declared return type, the result is an Object, which
    ''' is why callers wrap it in CStr.
    ''' </summary>
    Private Function GetComponentMember(ByVal componentInfos As List(Of FinishedReporting.ComponentInfo), ByVal strMember As String, ByVal strName As String)
        Dim strResult As String = ""
        For i As Integer = 0 To componentInfos.Count - 1
            If componentInfos(i).Name = strName Then
                Return componentInfos(i).Member
            End If
        Next

        Return strResult

    End Function
#End Region
End Class
''' <summary>
''' Holds a name together with one TemplateParameter, which wraps a list of parameter strings.
''' </summary>
Public Class TemplateParameters
    Public Property Name As String
    Public Property Parameters As TemplateParameter
End Class
Public Class TemplateParameter
    Public Property Parameters As List(Of String)
End Class
End Namespace
