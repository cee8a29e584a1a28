' Builds and binds the data behind a finished report and its subreports, and keeps the view's
' stored subreport records in step with the designer. When a subreport control is dropped in the
' designer, ActiveDesignPanel_ComponentAdded stores a blank layout and a link under the current
' view. SetSR later reads that link and layout back, rebuilds the subreport and binds it to the
' shared SubReportDataset. RefreshData rebuilds the shared ReportDataSet from global filtered
' tables, hands it to UpdateReportDatasources, then runs UpdateParameterValues, which SetSR also
' calls. Option Compare Text makes every string = and Select Case here ignore case.
Option Compare Text

Imports System.ComponentModel.Design
Imports System.IO
Imports System.Xml.Serialization
Imports DevExpress.AIIntegration
Imports DevExpress.Pdf
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports.UserDesigner.Native

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    'Required by the Windows Form Designer

    Dim SubReportDataset As DataSet

    ''' <summary>
    ''' Handle selection of a new subreport added from the toolbox, renaming the dummy report to match Name_SubReportName
    ''' </summary>
    Private Sub ActiveDesignPanel_ComponentAdded(sender As Object, e As System.ComponentModel.Design.ComponentEventArgs)
        ' Components created while the form loads a saved layout also arrive here. The flag keeps
        ' them from being registered again as new subreports and from having their table
        ' expressions rewritten.
        If FinishedReportFormLoading = False Then
            Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim SR As XRSubreport = TryCast(e.Component, XRSubreport)
            If SR IsNot Nothing Then

                ' The designer host is read through the panel that raised the event, so sender
                ' must be an XRDesignPanel. Its transaction description tells a paste apart from a
                ' drop from the toolbox, and under Option Compare Text the match ignores case.
                Dim h As IDesignerHost = TryCast(CType(sender, DevExpress.XtraReports.UserDesigner.XRDesignPanel).GetService(GetType(IDesignerHost)), IDesignerHost)
                Dim PasteFlag As Boolean = False
                If h.TransactionDescription = "Paste components" Then
                    PasteFlag = True
                End If
                If PasteFlag = False Then

                    ' The name joins the view file name, without folder or extension, to the
                    ' control name. A view Sales.vdm with control xrSubreport1 gives
                    ' Sales_xrSubreport1, which NormalizeFinishedReportComponentName then adjusts.
                    ' The result is used as both Name and DisplayName of the blank report.
                    Dim reportName As String = NormalizeFinishedReportComponentName(Path.GetFileNameWithoutExtension(CurrentReport.ViewName) & "_" & SR.Name)

                    Dim NewReport = New XtraReport() With {.Name = reportName, .DisplayName = reportName}


                    SR.ReportSource = NewReport

                    ' Two records are kept per subreport: an FRSubReport entry keyed by report
                    ' name that will hold the layout, and a SubReportLink from that report name to
                    ' the control name. SetSR finds the link by control name and then the layout
                    ' by report name, so both records must be added.
                    CurrentReport.SubReports.Add(New FRSubReport With {.Name = NewReport.Name})
                    Dim SubReportLink As New SubReportLink With {.Report = NewReport.Name, .SubReport = SR.Name}
                    CurrentReport.SubReportLinks.Add(SubReportLink)
                    Dim reportLayout As String

                    ' Save the XtraReport to XML
                    Using ms = New MemoryStream()
                        ' The blank layout is serialized to XML and decoded as UTF-8, so it can be
                        ' stored with the view as text lines.
                        NewReport.SaveLayoutToXml(ms)
                        reportLayout = System.Text.Encoding.UTF8.GetString(ms.ToArray())
                    End Using

                    ' CRLF and lone CR are both turned into LF before splitting, so the stored
                    ' lines carry no stray carriage returns whichever line ending the XML holds.
                    ' StringSplitOptions.None keeps empty lines, including a trailing one.
                    Dim ReportLayoutLines = reportLayout.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, System.StringSplitOptions.None)

                    Dim x As New ArrayList
                    For Each line In ReportLayoutLines
                        x.Add(line)
                    Next

                    ' The first entry whose name matches receives the layout lines. SetSR passes
                    ' these lines to ReportLayoutLoader.LoadReportXtraReport when there is at
                    ' least one.
                    For ii As Integer = 0 To CurrentReport.SubReports.Count - 1
                        If CurrentReport.SubReports(ii).Name = NewReport.Name Then
                            CurrentReport.SubReports(ii).Report = x
                            Exit For
                        End If
                    Next
                Else
                    ' A pasted subreport is taken back out of the designer container and gets no
                    ' FRSubReport entry or link. The user is then told that copying is not
                    ' allowed.
                    System.ComponentModel.Design.IDesignerHostExtentions.RemoveFromContainer(h, SR)
                    XtraMessageBox.Show("Copying Sub-Reports is not permitted.")
                End If
            End If


            'Detect new tables being added to the report
            Dim t As XRTable = TryCast(e.Component, XRTable)
            ' This check sits outside the subreport branch, so it runs for every added component,
            ' pasted or not, and visits each expression binding of every cell in every row.
            If t IsNot Nothing Then
                For Each r As XRTableRow In t.Rows
                    For Each c As XRTableCell In r.Cells
                        For Each eb As ExpressionBinding In c.ExpressionBindings
                            Dim ArrEB As String() = eb.Expression.Split("[.]")
                            ' When the expression splits into more than one piece, it is rewritten
                            ' as an opening bracket followed by the third piece, and the pieces
                            ' before it are discarded.
                            If ArrEB.Count > 1 Then
                                eb.Expression = "[" & ArrEB(2)
                            End If
                        Next
                    Next
                Next
            End If


        End If
    End Sub


    Private Function CheckChartVersion(Report As Object) As Boolean
        ' Check version
        Dim ReportVersion As Version = New Version(Report.Version.ToString())
        Dim MinimumVersion As Version = New Version(9, 1, 0, 0)

        If ReportVersion < MinimumVersion Then
            ' Upgrade the report
            Return True
        Else
            ' No upgrade needed
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the shared ReportDataSet for the view's mode, binds it to Report, then applies the
    ''' view's parameter values. Each table is copied from its global source, because a DataTable
    ''' can belong to only one DataSet and adding a table owned elsewhere throws. Copying also keeps
    ''' the renames below off the global tables.
    ''' </summary>
    Public Sub RefreshData(ByVal CurrentReport As ViewInfo, ByVal Report As XtraReport)
        ' Errors while building the dataset are shown to the user. Parameters are still applied
        ' below, even to a report with no data.
        Try

            ' This call runs first inside the Try. If it throws, the dataset is not rebuilt and
            ' ReportDataSet keeps whatever it held before, although parameters are still applied
            ' below.
            GetViewParameters(CurrentReport, Report)

            ' A new DataSet named VDMData replaces the previous one on every refresh. If
            ' FinishedReportDatatable matches none of Details, Summary or Multi, the dataset stays
            ' empty and UpdateReportDatasources is not called.
            ReportDataSet = New DataSet With {.DataSetName = "VDMData"}
            Select Case CurrentReport.FinishedReportDatatable
                Case "Details"
                    Dim dtBindingTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                    dtBindingTable.TableName = "Details"
                    ' VB Or evaluates both sides, so VoVSettings must not be Nothing even when
                    ' IsVoV is False. Otherwise the exception is shown and the report gets an
                    ' empty dataset.
                    If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Then
                        ReportDataSet.Tables.Add(dtBindingTable)
                    ElseIf CurrentReport.VoVOption = "BuildDataset" Then
                        ' For a BuildDataset view of views, a view with report tables gets the
                        ' single Details table. With none, every table of GlobalVars.dsVoV is
                        ' copied under its own name, so no table is called Details unless dsVoV
                        ' has one.
                        If CurrentReport.ReportTables.Count > 0 Then
                            'Copy the binding table
                            ReportDataSet.Tables.Add(dtBindingTable)
                        Else

                            'Copy dt(n)
                            For ii As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ReportDataSet.Tables.Add(GlobalVars.dsVoV.Tables(ii).Copy())
                            Next

                        End If
                    Else

                        'Copy the binding table
                        ReportDataSet.Tables.Add(dtBindingTable)

                    End If

                    UpdateReportDatasources(ReportDataSet, "Details", Report, CurrentReport)
                Case "Summary"

                    ' Summary mode mirrors Details but uses the filtered summary table. The same
                    ' view-of-views rules decide between it and the dsVoV copies.
                    Dim dtSummary = GlobalVars.dtSummaryFiltered.Copy
                    dtSummary.TableName = "Summary"
                    If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Then
                        ReportDataSet.Tables.Add(dtSummary)
                    ElseIf CurrentReport.VoVOption = "BuildDataset" Then
                        If CurrentReport.ReportTables.Count > 0 Then
                            'Copy the binding table
                            ReportDataSet.Tables.Add(dtSummary)
                        Else

                            'Copy dt(n)
                            For ii As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ReportDataSet.Tables.Add(GlobalVars.dsVoV.Tables(ii).Copy())
                            Next

                        End If
                    Else

                        'Copy the binding table
                        ReportDataSet.Tables.Add(dtSummary)

                    End If

                    UpdateReportDatasources(ReportDataSet, "Summary", Report, CurrentReport)
                Case "Multi"
                    Dim dtBindingTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                    dtBindingTable.TableName = "Details"
                    Dim dtSummary = GlobalVars.dtSummaryFiltered.Copy
                    dtSummary.TableName = "Summary"
                    ' Multi mode also treats the SingleSummary option like a plain view. There, a
                    ' multi-query run copies every table of MultiQueryDS under its own name
                    ' instead of adding Details and Summary; otherwise both of those tables are
                    ' added.
                    If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Or CurrentReport.VoVOption = "SingleSummary" Then
                        If GlobalVars.RunInfo.MultiQuery Then
                            For ii As Integer = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables.Count - 1
                                ReportDataSet.Tables.Add(GlobalVars.RunInfo.MultiQueryDS.Tables(ii).Copy())
                            Next

                        Else
                            ReportDataSet.Tables.Add(dtBindingTable)
                            ReportDataSet.Tables.Add(dtSummary)
                        End If

                    Else
                        ' Any other view-of-views option lands here, with no BuildDataset check as
                        ' in the single-table modes. Report tables mean Details and Summary are
                        ' added; no report tables means the dsVoV copies are added.
                        If CurrentReport.ReportTables.Count > 0 Then
                            ReportDataSet.Tables.Add(dtBindingTable)
                            ReportDataSet.Tables.Add(dtSummary)
                        Else

                            'Copy dt(n)
                            For ii As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ReportDataSet.Tables.Add(GlobalVars.dsVoV.Tables(ii).Copy())
                            Next

                        End If
                    End If

                    ' Transposed tables are added only when the matching flag is set. For a view
                    ' of views outside the first branch's conditions, they are added only if
                    ' report tables exist, so the dsVoV branch never gets them.
                    If CurrentReport.TransposeDetail Then
                        'Copy the transposed binding table
                        Dim dtTransposed As DataTable = Nothing
                        dtTransposed = GlobalVars.AppConnections.BindingTableFilteredTransposed.Copy
                        dtTransposed.TableName = "Details_Transposed"
                        If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Or CurrentReport.VoVOption = "SingleSummary" Then
                            ReportDataSet.Tables.Add(dtTransposed)
                        Else
                            If CurrentReport.ReportTables.Count > 0 Then
                                ReportDataSet.Tables.Add(dtTransposed)
                            End If
                        End If
                    End If

                    ' The summary transpose follows the same rules as the detail transpose, adding
                    ' the summary transposed table as Summary_Transposed.
                    If CurrentReport.TransposeSummary Then
                        Dim dtTransposed As DataTable = Nothing
                        dtTransposed = GlobalVars.AppConnections.BindingTableSummaryTransposed.Copy
                        dtTransposed.TableName = "Summary_Transposed"
                        If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Or CurrentReport.VoVOption = "SingleSummary" Then
                            ReportDataSet.Tables.Add(dtTransposed)
                        Else
                            If CurrentReport.ReportTables.Count > 0 Then
                                ReportDataSet.Tables.Add(dtTransposed)
                            End If
                        End If
                    End If

                    UpdateReportDatasources(ReportDataSet, "Multi", Report, CurrentReport)
            End Select
        Catch ex As Exception
            ' Only the message is shown and the exception is not rethrown, so the caller cannot
            ' tell that loading failed.
            XtraMessageBox.Show("The report data could not be loaded: " & ex.Message)
        End Try

        ' This call sits outside the Try, so parameters are applied whether or not the dataset was
        ' built.
        UpdateParameterValues(CurrentReport, Report)

    End Sub


    ''' <summary>
    ''' For each report parameter, finds the first matching view parameter and copies its value
    ''' across. View-level parameters match by normalized name; any other parameter matches a view
    ''' parameter with the same name, ignoring case.
    ''' </summary>
    Private Sub UpdateParameterValues(CurrentReport As ViewInfo, ByVal Report As XtraReport)
        ' Any exception, such as a failed date conversion, stops updating only that parameter.
        ' The error is shown to the user.
        For ii As Integer = 0 To Report.Parameters.Count - 1
            ' Each report parameter has its own Try, so a failure ends the search for that
            ' parameter only, and the loop moves on to the next one.
            Try
                For VP As Integer = 0 To CurrentReport.Parameters.Count - 1
                    Dim viewParam As ViewParameter
                    viewParam = CurrentReport.Parameters(VP)
                    ' And evaluates both sides, so CheckFRVersion is called on every pass. Because
                    ' this sits inside the inner loop, a report parameter with an empty
                    ' description is relabelled as view-level only when the view has at least one
                    ' parameter.
                    If Report.Parameters(ii).Description = "" And My.Forms.VDMMain.CheckFRVersion() Then
                        Report.Parameters(ii).Description = "View Level Parameter"
                    End If

                    'Parameter being changed
                    If Report.Parameters(ii).Description = "View Level Parameter" Then
                        ' Question marks are removed and spaces become underscores on the view
                        ' side, and the ViewParameter_ prefix is removed on the report side. For
                        ' example, "Start Date?" becomes Start_Date, and ViewParameter_Start_Date
                        ' also becomes Start_Date, so the two match.
                        If viewParam.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(ii).Name.Replace("ViewParameter_", "") Then
                            ' None, String and DateTime all strip ObjectIdentifier from the value,
                            ' so a value 'abc' with identifier ' becomes abc. Decimal, Integer and
                            ' any other type assign the stored value unchanged.
                            Select Case viewParam.DataType
                                Case "None"
                                    If viewParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(ii).Value = viewParam.Value.Replace(viewParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(ii).Value = viewParam.Value
                                    End If
                                Case "String"
                                    If viewParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(ii).Value = viewParam.Value.Replace(viewParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(ii).Value = viewParam.Value
                                    End If
                                Case "DateTime"
                                    If viewParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(ii).Value = viewParam.Value.Replace(viewParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(ii).Value = viewParam.Value
                                    End If

                                Case "Decimal"
                                    Report.Parameters(ii).Value = viewParam.Value
                                Case "Integer"
                                    Report.Parameters(ii).Value = viewParam.Value
                                Case Else
                                    Report.Parameters(ii).Value = viewParam.Value
                            End Select
                            ' The loop stops at the first matching view parameter, so a later one
                            ' with the same normalized name is ignored.
                            Exit For
                        End If
                    Else
                        If viewParam.Name = Report.Parameters(ii).Name Then
                            If viewParam.DataType = "DateTime" Then
                                ' Quotes are removed first, then VB converts the string to
                                ' DateTime using the current culture. Text that does not parse
                                ' throws and is reported by the Catch below.
                                Dim dateTimeVal As DateTime = viewParam.Value.Replace("'", "")
                                Report.Parameters(ii).Value = dateTimeVal
                            Else
                                Report.Parameters(ii).Value = viewParam.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                XtraMessageBox.Show("Parameter " & Report.Parameters(ii).Name & " could not be set: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the subreport for control Report from the layout stored in CurrentReport and binds
    ''' it to SubReportDataset. Details and Summary bind the report and the controls placed directly
    ''' on each band to that table. Multi leaves the report unbound, binds controls nested one level
    ''' down, and takes pivot grid members from components. Any other type binds only the calculated
    ''' fields.
    ''' </summary>
    Private Sub SetSR(ByVal Report As XRSubreport, ByVal type As String, CurrentReport As ViewInfo, components As List(Of ComponentInfo))
        Dim SubReport As XtraReport = New XtraReport


        'Find the link
        Dim Link As New SubReportLink
        ' The link is found by control name, matching the link that
        ' ActiveDesignPanel_ComponentAdded adds, and the first match wins.
        For ii As Integer = 0 To CurrentReport.SubReportLinks.Count - 1
            If CurrentReport.SubReportLinks(ii).SubReport = Report.Name Then
                Link = CurrentReport.SubReportLinks(ii)
                Exit For
            End If
        Next

        'Load from XML
        For ii As Integer = 0 To CurrentReport.SubReports.Count - 1
            ' This loop has no Exit For, so if several entries match, the last one with stored
            ' lines is loaded. When nothing matches, or the stored layout has no lines, SubReport
            ' stays the blank report created above.
            If Report.Name = Link.SubReport And CurrentReport.SubReports(ii).Name = Link.Report Then
                If CurrentReport.SubReports(ii).Report.Count > 0 Then
                    SubReport = ReportLayoutLoader.LoadReportXtraReport(CurrentReport.SubReports(ii).Report)
                End If
            End If

        Next

        ' Update datasource for local calculated fields
        For ii As Integer = 0 To SubReport.CalculatedFields.Count - 1
            SubReport.CalculatedFields(ii).DataSource = SubReportDataset
        Next

        Select Case type
            Case "Details"
                SubReport.DataSource = SubReportDataset
                SubReport.DataMember = type
                For ib As Integer = 0 To SubReport.Bands.Count - 1

                    ' Detail report bands get the dataset but keep their own DataMember, and any
                    ' failure here is ignored.
                    If TypeOf SubReport.Bands(ib) Is DetailReportBand Then
                        Dim detailBand As DetailReportBand = SubReport.Bands(ib)

                        Try ' The database field isn't always used. 
                            detailBand.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If


                    ' This mode checks only the controls placed directly on each band; controls
                    ' inside panels or other containers stay as loaded.
                    For ic As Integer = 0 To SubReport.Bands(ib).Controls.Count - 1
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRChart Then
                            ' Both the chart and each of its series get the dataset. An error on
                            ' one chart is ignored, and the loop moves on to the next control.
                            Try
                                'get the chart control
                                Dim chart1 As XRChart = CType(SubReport.Bands(ib).Controls(ic), XRChart)

                                'set the data source
                                chart1.DataSource = SubReportDataset

                                For ix As Integer = 0 To chart1.Series.Count - 1
                                    chart1.Series(ix).DataSource = SubReportDataset
                                Next
                            Catch ex As Exception

                            End Try
                        End If
                        ' Pivot grids and cross tabs are set to the Details table, whatever member
                        ' their layout held.
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRPivotGrid Then
                            Dim XRC As XRPivotGrid = CType(SubReport.Bands(ib).Controls(ic), XRPivotGrid)
                            XRC.DataSource = SubReportDataset
                            XRC.DataMember = "Details"
                        End If
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRCrossTab Then
                            Dim XRC1 As XRCrossTab = CType(SubReport.Bands(ib).Controls(ic), XRCrossTab)
                            XRC1.DataSource = SubReportDataset
                            XRC1.DataMember = "Details"
                        End If
                    Next
                Next
            ' Summary mirrors Details, with the report, pivot grids and cross tabs pointed at the
            ' Summary table.
            Case "Summary"
                SubReport.DataSource = SubReportDataset
                SubReport.DataMember = type
                For ib As Integer = 0 To SubReport.Bands.Count - 1

                    If TypeOf SubReport.Bands(ib) Is DetailReportBand Then
                        Dim detailBand As DetailReportBand = SubReport.Bands(ib)

                        Try
                            detailBand.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If


                    For ic As Integer = 0 To SubReport.Bands(ib).Controls.Count - 1
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRChart Then
                            Try
                                'get the chart control
                                Dim chart1 As XRChart = CType(SubReport.Bands(ib).Controls(ic), XRChart)

                                'set the data source
                                chart1.DataSource = SubReportDataset

                                For ix As Integer = 0 To chart1.Series.Count - 1
                                    chart1.Series(ix).DataSource = SubReportDataset
                                Next

                            Catch ex As Exception

                            End Try
                        End If
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRPivotGrid Then
                            Dim XRC As XRPivotGrid = CType(SubReport.Bands(ib).Controls(ic), XRPivotGrid)
                            XRC.DataSource = SubReportDataset
                            XRC.DataMember = "Summary"
                        End If
                        If TypeOf SubReport.Bands(ib).Controls(ic) Is XRCrossTab Then
                            Dim XRC1 As XRCrossTab = CType(SubReport.Bands(ib).Controls(ic), XRCrossTab)
                            XRC1.DataSource = SubReportDataset
                            XRC1.DataMember = "Summary"
                        End If
                    Next
                Next
            Case "Multi"
                ' In Multi mode the report itself is unbound; only detail bands, calculated fields
                ' and the nested controls get the dataset.
                SubReport.DataSource = Nothing
                For ib As Integer = 0 To SubReport.Bands.Count - 1

                    If TypeOf SubReport.Bands(ib) Is DetailReportBand Then
                        Dim detailBand As DetailReportBand = SubReport.Bands(ib)
                        Try
                            detailBand.DataSource = SubReportDataset
                        Catch ex As Exception

                        End Try
                    End If
                    'Loop through bands with regions
                    For ic As Integer = 0 To SubReport.Bands(ib).Controls.Count - 1
                        ' Only controls one level inside each band control are examined, such as
                        ' those inside a panel. Controls placed directly on a band are not rebound
                        ' in this mode.
                        For id As Integer = 0 To SubReport.Bands(ib).Controls(ic).Controls.Count - 1
                            If TypeOf SubReport.Bands(ib).Controls(ic).Controls(id) Is XRChart Then
                                Try
                                    'get the chart control
                                    Dim chart1 As XRChart = CType(SubReport.Bands(ib).Controls(ic).Controls(id), XRChart)

                                    'set the data source
                                    chart1.DataSource = SubReportDataset

                                    For ix As Integer = 0 To chart1.Series.Count - 1
                                        chart1.Series(ix).DataSource = SubReportDataset
                                    Next

                                Catch ex As Exception

                                End Try
                            End If
                            If TypeOf SubReport.Bands(ib).Controls(ic).Controls(id) Is XRPivotGrid Then
                                Dim XRC As XRPivotGrid = CType(SubReport.Bands(ib).Controls(ic).Controls(id), XRPivotGrid)
                                XRC.DataSource = SubReportDataset
                                ' The pivot grid's member comes from GetDataMember, which is given
                                ' the component list, the Pivot kind and the control name.
                                XRC.DataMember = GetDataMember(components, "Pivot", XRC.Name)
                            End If
                            If TypeOf SubReport.Bands(ib).Controls(ic).Controls(id) Is XRCrossTab Then
                                Dim XRC1 As XRCrossTab = CType(SubReport.Bands(ib).Controls(ic).Controls(id), XRCrossTab)
                                ' Cross tabs get the dataset but keep the DataMember saved in
                                ' their layout.
                                XRC1.DataSource = SubReportDataset
                            End If
                        Next
                    Next
                Next
        End Select

        ' Parameters are applied to the rebuilt subreport with the same matching rules as the main
        ' report.
        UpdateParameterValues(CurrentReport, SubReport)

        ' The subreport is assigned last, so the control receives it only after it has been
        ' loaded, bound and given its parameters.
        Report.ReportSource = SubReport
    End Sub
End Class
