' Loads saved subreport layouts from the current view into a report's XRSubreport controls and
' binds each loaded report to the form's datasets. Each layout is kept as a list of text lines, so
' it is written to a temporary .repx file, loaded into a new XtraReport and then deleted.
' SetSubReports covers every subreport in the designer's active report and passes a copy of ds1 to
' UpdateReportDatasources and UpdateMasterDatasources. AddSubReports handles one subreport and
' binds ds itself, choosing the binding by a data member string. GetDatamemberDetails supplies
' pivot grid members. Option Compare Text makes string comparisons with = and Select Case ignore
' case.
Option Compare Text

Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Drawing
Imports DevExpress.DataAccess.Native.ObjectBinding
Imports System.Text.RegularExpressions

Namespace PELLANIA
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' ds is bound directly to loaded reports and their controls, while ds1 is only copied, once
    ''' for each subreport in SetSubReports, so ds1 must be filled before that runs.
    ''' </summary>
    Dim ds1, ds As DataSet

    Private Sub AddSubReports(ByVal subrpt As XRSubreport, ByVal calcDataMember As String, ByVal thisView As ViewInfo, ByVal components As List(Of ComponentInfo))

        Dim newDoc As New XtraReport

        ' If no link names this subreport, this default-constructed link is kept, and the loop
        ' below compares against its unset fields, so usually nothing is loaded and newDoc stays
        ' an empty report.
        Dim SubReportLink As New SubReportLink
        For l As Integer = 0 To thisView.SubReportLinks.Count - 1
            If thisView.SubReportLinks.Item(l).SubReport = subrpt.Name Then
                SubReportLink = thisView.SubReportLinks.Item(l)
                Exit For
            End If
        Next

        For m As Integer = 0 To thisView.SubReports.Count - 1
            ' Uses And, not AndAlso, so both sides are always evaluated. Every stored subreport
            ' whose name matches the link is written and loaded into the same newDoc in turn.
            If subrpt.Name = SubReportLink.SubReport And thisView.SubReports(m).Name = SubReportLink.Report Then
                If thisView.SubReports(m).Report.Count > 0 Then
                    ' The temporary path depends only on AppData and CustomGridLayoutDir, so each
                    ' load overwrites the previous file. Calls that overlap would share the same
                    ' file.
                    Dim dstream As New StreamWriter(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                    For p As Integer = 0 To thisView.SubReports(m).Report.Count - 1
                        dstream.WriteLine(thisView.SubReports(m).Report(p))
                    Next
                    ' The writer must be closed before LoadLayout reads the file, so that all
                    ' lines are flushed. The file is deleted only after loading.
                    dstream.Close()
                    DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub() newDoc.LoadLayout(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx"))
                    Kill(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                End If
            End If
        Next


        ' Calculated fields are pointed at ds whatever calcDataMember is, even when no case below
        ' matches.
        For i As Integer = 0 To newDoc.CalculatedFields.Count - 1
            Dim calcFields As DevExpress.XtraReports.UI.CalculatedField = newDoc.CalculatedFields(i)
            calcFields.DataSource = ds
        Next

        ' The member names are wrapped in ReportDivider on both sides. Because of Option Compare
        ' Text, a value that differs only in letter case, for example "fact_sales" between
        ' dividers, still selects the Fact_Sales case.
        Select Case calcDataMember
            Case CurrentConnection.ReportDivider & "Fact_Replenishment" & CurrentConnection.ReportDivider
                newDoc.DataSource = ds
                newDoc.DataMember = calcDataMember


                For a As Integer = 0 To newDoc.Bands.Count - 1
                    If TypeOf newDoc.Bands(a) Is DetailReportBand Then
                        Dim band As DetailReportBand = newDoc.Bands(a)
                        ' If a detail band rejects the dataset, the empty Catch drops the error
                        ' and binding continues with the band's controls.
                        Try
                            band.DataSource = ds
                        Catch ex As Exception

                        End Try
                    End If
                    ' In the two fact-table cases only direct children of each band are checked,
                    ' so a chart or pivot placed inside a container control is not rebound here.
                    For w As Integer = 0 To newDoc.Bands(a).Controls.Count - 1
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRChart Then
                            Try
                                Dim xRChart As XRChart = newDoc.Bands(a).Controls(w)
                                xRChart.DataSource = ds
                                For x As Integer = 0 To xRChart.Series.Count - 1
                                    xRChart.Series.Item(x).DataSource = ds
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRPivotGrid Then
                            Dim xpivot As XRPivotGrid = newDoc.Bands(a).Controls(w)
                            xpivot.DataSource = ds
                            ' Pivot grids and cross tabs get the same member as the report itself,
                            ' so all of them read the same fact table.
                            xpivot.DataMember = CurrentConnection.ReportDivider & "Fact_Replenishment" & CurrentConnection.ReportDivider
                        End If
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRCrossTab Then
                            Dim xrcrosstab As XRCrossTab = newDoc.Bands(a).Controls(w)
                            xrcrosstab.DataSource = ds
                            xrcrosstab.DataMember = CurrentConnection.ReportDivider & "Fact_Replenishment" & CurrentConnection.ReportDivider
                        End If
                    Next
                Next
            Case CurrentConnection.ReportDivider & "Fact_Sales" & CurrentConnection.ReportDivider
                newDoc.DataSource = ds
                newDoc.DataMember = calcDataMember
                For a As Integer = 0 To newDoc.Bands.Count - 1
                    If TypeOf newDoc.Bands(a) Is DetailReportBand Then
                        Dim band As DetailReportBand = newDoc.Bands(a)
                        Try
                            band.DataSource = ds
                        Catch ex As Exception

                        End Try
                    End If
                    For w As Integer = 0 To newDoc.Bands(a).Controls.Count - 1
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRChart Then
                            Try
                                Dim xRChart As XRChart = newDoc.Bands(a).Controls(w)
                                xRChart.DataSource = ds
                                For x As Integer = 0 To xRChart.Series.Count - 1
                                    xRChart.Series.Item(x).DataSource = ds
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRPivotGrid Then
                            Dim xpivot As XRPivotGrid = newDoc.Bands(a).Controls(w)
                            xpivot.DataSource = ds
                            xpivot.DataMember = CurrentConnection.ReportDivider & "Fact_Sales" & CurrentConnection.ReportDivider
                        End If
                        If TypeOf newDoc.Bands(a).Controls(w) Is XRCrossTab Then
                            Dim xrcrosstab As XRCrossTab = newDoc.Bands(a).Controls(w)
                            xrcrosstab.DataSource = ds
                            xrcrosstab.DataMember = CurrentConnection.ReportDivider & "Fact_Sales" & CurrentConnection.ReportDivider
                        End If
                    Next
                Next
            Case CurrentConnection.ReportDivider & "Leftlist_FromDate" & CurrentConnection.ReportDivider
                ' For Leftlist_FromDate the report itself has no data source. Only detail bands
                ' and the controls nested one level below the band's controls are bound.
                newDoc.DataSource = Nothing
                For a As Integer = 0 To newDoc.Bands.Count - 1
                    If TypeOf newDoc.Bands(a) Is DetailReportBand Then
                        Dim band As DetailReportBand = newDoc.Bands(a)
                        Try
                            band.DataSource = ds
                        Catch ex As Exception

                        End Try
                    End If
                    For w As Integer = 0 To newDoc.Bands(a).Controls.Count - 1
                        ' This case looks one level deeper than the fact cases, at the children of
                        ' each band control, and does not check the band controls themselves.
                        For q As Integer = 0 To newDoc.Bands(a).Controls(w).Controls.Count - 1
                            If TypeOf newDoc.Bands(a).Controls(w).Controls(q) Is XRChart Then
                                Try
                                    Dim xRChart As XRChart = newDoc.Bands(a).Controls(w).Controls(q)
                                    xRChart.DataSource = ds
                                    For x As Integer = 0 To xRChart.Series.Count - 1
                                        xRChart.Series.Item(x).DataSource = ds
                                    Next
                                Catch ex As Exception

                                End Try
                            End If
                            If TypeOf newDoc.Bands(a).Controls(w).Controls(q) Is XRPivotGrid Then
                                Dim xpivot As XRPivotGrid = newDoc.Bands(a).Controls(w).Controls(q)
                                xpivot.DataSource = ds
                                ' The pivot grid's member comes from the components list matched
                                ' by control name. It is an empty string when no component has
                                ' that name.
                                xpivot.DataMember = GetDatamemberDetails(components, "XRPivotGrid", xpivot.Name)
                            End If
                            If TypeOf newDoc.Bands(a).Controls(w).Controls(q) Is XRCrossTab Then
                                Dim xrcrosstab As XRCrossTab = newDoc.Bands(a).Controls(w).Controls(q)
                                ' Cross tabs in this case get the dataset but no data member.
                                xrcrosstab.DataSource = ds
                            End If
                        Next
                    Next
                Next
        End Select

        ' Assigned even when no layout was loaded, in which case the subreport shows the empty
        ' XtraReport created above.
        subrpt.ReportSource = newDoc
    End Sub
    Private Sub SetSubReports()
        ' The loop walks the component container of the designer's active report, so it finds
        ' subreports in any band. Non-subreport components are skipped.
        For j As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Count - 1
            If TypeOf (ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Item(j)) Is XRSubreport Then
                Dim subrpt As XRSubreport = ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Item(j)
                Dim newDoc As New XtraReport


                Dim thisView As ViewInfo
                ' The view is fetched again for each subreport, and its SubReportLinks map
                ' subreport control names to stored report names.
                thisView = CurrentSettings.ReturnView
                Dim SubReportLink As New SubReportLink
                For l As Integer = 0 To thisView.SubReportLinks.Count - 1
                    If thisView.SubReportLinks.Item(l).SubReport = subrpt.Name Then
                        SubReportLink = thisView.SubReportLinks.Item(l)
                        Exit For
                    End If
                Next

                For m As Integer = 0 To thisView.SubReports.Count - 1
                    ' The first branch needs an exact name match (ignoring case). The ElseIf
                    ' branch matches the stored name after removing every character other than
                    ' letters, digits, spaces and hyphens. For example, a stored name "Sales_Q1
                    ' (A)" becomes "SalesQ1 A" and then matches a link whose Report is "SalesQ1
                    ' A".
                    If subrpt.Name = SubReportLink.SubReport And thisView.SubReports(m).Name = SubReportLink.Report Then
                        If thisView.SubReports(m).Report.Count > 0 Then
                            Dim dstream As New StreamWriter(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                            For p As Integer = 0 To thisView.SubReports(m).Report.Count - 1
                                dstream.WriteLine(thisView.SubReports(m).Report(p))
                            Next
                            dstream.Close()
                            DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub() newDoc.LoadLayout(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx"))
                            Kill(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                            ' The loaded report takes the link's report name, so later code can
                            ' find it by that name.
                            newDoc.Name = SubReportLink.Report
                        End If
                    ElseIf subrpt.Name = SubReportLink.SubReport And Regex.Replace(thisView.SubReports(m).Name, "[^a-zA-Z0-9 -]", "") = SubReportLink.Report Then
                        If thisView.SubReports(m).Report.Count > 0 Then
                            Dim dstream As New StreamWriter(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                            For p As Integer = 0 To thisView.SubReports(m).Report.Count - 1
                                dstream.WriteLine(thisView.SubReports(m).Report(p))
                            Next
                            dstream.Close()
                            DevExpress.Utils.DeserializationSettings.InvokeTrusted(Sub() newDoc.LoadLayout(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx"))
                            Kill(CurrentSession.AppData & "\CustomSub" & CustomGridLayoutDir & ".repx")
                            newDoc.Name = SubReportLink.Report
                        End If
                    End If
                Next


                ' This local ds1 hides the field, and each subreport gets its own copy, so changes
                ' that UpdateReportDatasources makes to one copy do not reach the field or other
                ' subreports.
                Dim ds1 As DataSet = Me.ds1.Copy
                ' The choice follows the view's FinishedReportDatatable, not the subreport. When
                ' no case matches, no report data source is set, but UpdateMasterDatasources still
                ' runs on newDoc.
                Select Case thisView.FinishedReportDatatable
                    Case CurrentConnection.ReportDivider & "Fact_Replenishment" & CurrentConnection.ReportDivider
                        UpdateReportDatasources(ds1, CurrentConnection.ReportDivider & "Fact_Replenishment" & CurrentConnection.ReportDivider, newDoc, thisView)
                    Case CurrentConnection.ReportDivider & "Fact_Sales" & CurrentConnection.ReportDivider
                        UpdateReportDatasources(ds1, CurrentConnection.ReportDivider & "Fact_Sales" & CurrentConnection.ReportDivider, newDoc, thisView)
                    Case CurrentConnection.ReportDivider & "Leftlist_FromDate" & CurrentConnection.ReportDivider
                        UpdateReportDatasources(ds1, CurrentConnection.ReportDivider & "Leftlist_FromDate" & CurrentConnection.ReportDivider, newDoc, thisView)
                End Select

                UpdateMasterDatasources(newDoc)
                subrpt.ReportSource = newDoc
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the Member of the first component whose Name equals name (case-insensitively under
    ''' Option Compare Text), or an empty string when the list has no such name.
    ''' </summary>
    Private Function GetDatamemberDetails(ByVal c1 As List(Of ComponentInfo), ByVal comp_type As String, name As String)

        Dim ret As String = ""
        For ii As Integer = 0 To c1.Count - 1
            If c1.Item(ii).Name = name Then
                Return c1.Item(ii).Member
            End If
        Next
        Return ret
    End Function
End Class
End Namespace
