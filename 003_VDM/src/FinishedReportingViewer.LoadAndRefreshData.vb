' Builds the data behind a finished report viewer and pushes the current view's parameter values
' into a DevExpress report. The Load handler reads the current view, picks the form icon, settles
' the VoV flag and then calls LoadDocument. RefreshData builds a dataset named "VDMData" from
' global filtered tables, hands it to UpdateReportDatasources, and then copies view parameters
' into the report; UpdateParameterValues repeats only that parameter pass. Option Compare Text
' makes every "=" and Select Case string test here case-insensitive, including the product names,
' file extension, data types and the "View Level Parameter" description.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraReports.UI
Imports VDM.RadAIChatControl

Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Starts False and is set only in the Load handler, and only to True. RefreshData reads it to
    ''' choose between the filtered tables and the dsVoV tables.
    ''' </summary>
    Private IsVoVDataset As Boolean
    Private _aiFirstShown As Boolean = False

    ''' <summary>
    ''' Handles the Load event of the FinishedReportingViewer control.
    ''' This method initializes the report viewer with the current view information,
    ''' updates the Bridgit Report Database connection, sets the form icon based
    ''' on the product name, and determines if the report is a VoV dataset. It also handles
    ''' any exceptions that occur during the loading process.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub FinishedReportingViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any exception here, including one from LoadDocument, is reported in a message box. The
        ' form then stays open with whatever state was set before the failure.
        Try
            'get current report information
            CurrentReport = GlobalVars.RunInfo.ReturnView

            ' Update the Bridgit Report Database connection for the current view
            bridgitReportConnectionName = ResolveFinishedReportConnectionName(CurrentReport)

            ' update counter
            GlobalVars.Usage.FinishedReportsViewer += 1

            BtnAnalyze.Enabled = False

            ' Both named products get the same icon; any other product name falls to the VDMv7
            ' icon.
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case "Analytics"
                    Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = AppResources.VDMv7
            End Select

            ' determine if the report is a VoV dataset
            If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                ' determine if the report is a VoV dataset
                If GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" Then
                    IsVoVDataset = True
                End If
            Else ' is a VDMU file
                ' A ".VDMV" file counts as VoV from its extension alone, while any other file
                ' needs RunInfo.IsVoV. In both cases only a VoVOption of "BuildDataSet" sets the
                ' flag.
                If GlobalVars.RunInfo.IsVoV = True Then
                    ' determine if the report is a VoV dataset
                    If GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" Then
                        IsVoVDataset = True
                    End If
                End If
            End If

            ' Runs after the VoV flag is decided, so the flag is already settled when the document
            ' loads.
            LoadDocument()

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Removes view-level report parameters that no longer match any parameter of the current view.
    ''' DeleteParameter reads inverted: True keeps the parameter and only False removes it.
    ''' </summary>
    Private Sub RemoveOldViewParameters(ByVal Report As XtraReport)
        Dim DeleteParameter As Boolean
        Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView()

        ' Walks backwards so RemoveAt(i) never shifts a parameter that has not been checked yet.
        For i = Report.Parameters.Count - 1 To 0 Step -1
            ' Starts True (kept) for parameters that are not view-level, and False (removed unless
            ' matched) for view-level ones.
            DeleteParameter = Report.Parameters(i).Description <> "View Level Parameter"

            ' A parameter that is not view-level is always kept. If the view has no
            ' parameters, this loop never runs and every view-level parameter is removed.
            For p = 0 To CurrentReport.Parameters.Count - 1
                Dim ReportingParam As ViewParameter = CurrentReport.Parameters(p)
                If Report.Parameters(i).Description = "View Level Parameter" Then

                    ' The view name drops "?" and turns spaces into "_", and the report name drops
                    ' its "ViewParameter_" prefix. For example, "Start Date?" and
                    ' "ViewParameter_Start_Date" both give "Start_Date", so the parameter is kept.
                    If ReportingParam.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(i).Name.Replace("ViewParameter_", "") Then
                        DeleteParameter = True
                        Exit For
                    End If
                Else
                    DeleteParameter = True
                End If


            Next

            If DeleteParameter = False Then Report.Parameters.RemoveAt(i)
        Next

    End Sub

    ''' <summary>
    ''' Clears the cached AI chat context before rebuilding, so a reopened chat sees the new data.
    ''' The dataset is built first and the parameters are copied second; a failure in the first step
    ''' skips the second.
    ''' </summary>
    Public Sub RefreshData(Report As XtraReport)
        'flush cached AI chat so it picks up the new data on re-open
        ReportViewerVoiceContextRegistry.Invalidate(BridgitViewerChatId)

        'get current report information
        CurrentReport = GlobalVars.RunInfo.ReturnView

        Dim CurrentReportStored As ViewInfo = CurrentReport
        bridgitReportConnectionName = ""

        bridgitReportConnectionName = ResolveFinishedReportConnectionName(CurrentReportStored)

        Try
            Select Case CurrentReportStored.FinishedReportDatatable

                Case "Details"
                    Dim dtData As DataTable
                    Dim dtSet As DataSet
                    ' Copy() gives the report its own table, so renaming it to "Details" leaves
                    ' the global BindingTableFiltered untouched.
                    dtData = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                    dtData.TableName = "Details"
                    dtSet = New DataSet With {.DataSetName = "VDMData"}

                    'Add Table to Dataset
                    If IsVoVDataset = False Or CurrentReportStored.VoVSettings.UnionAll = True Or (IsVoVDataset = True AndAlso CurrentReportStored.ReportTables.Count > 0) Then
                        ' The filtered table is used when the data is not VoV, when UnionAll is
                        ' set, or when the VoV view has ReportTables. Otherwise a copy of each
                        ' dsVoV table is added instead. Because Or does not short-circuit,
                        ' VoVSettings is evaluated even when IsVoVDataset is False.
                        dtSet.Tables.Add(dtData)
                    Else
                        ' add VoV tables to Dataset
                        For iTables As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            dtSet.Tables.Add(GlobalVars.dsVoV.Tables(iTables).Copy)
                        Next
                    End If

                    UpdateReportDatasources(dtSet, "Details", Report)

                ' Follows the same table rule as "Details", but uses dtSummaryFiltered under the
                ' name "Summary".
                Case "Summary"

                    Dim dtData As DataTable
                    Dim dtSet As DataSet
                    dtData = GlobalVars.dtSummaryFiltered.Copy()
                    dtData.TableName = "Summary"
                    dtSet = New DataSet With {.DataSetName = "VDMData"}

                    'Add Table to Dataset

                    If IsVoVDataset = False Or CurrentReportStored.VoVSettings.UnionAll = True Or (IsVoVDataset = True AndAlso CurrentReportStored.ReportTables.Count > 0) Then
                        dtSet.Tables.Add(dtData)
                    Else
                        ' add VoV tables to Dataset
                        For iTables As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            dtSet.Tables.Add(GlobalVars.dsVoV.Tables(iTables).Copy)
                        Next
                    End If

                    UpdateReportDatasources(dtSet, "Summary", Report)


                ' Unlike Details and Summary, a VoV view with ReportTables here does not switch to
                ' the filtered tables. It gets the dsVoV tables plus one extra "VoV_Data" table.
                Case "Multi"

                    ' create datatables
                    Dim dtData1 As DataTable
                    Dim dtData2 As DataTable
                    dtData1 = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                    dtData1.TableName = "Details"

                    dtData2 = GlobalVars.dtSummaryFiltered.Copy()
                    dtData2.TableName = "Summary"

                    Dim DataSet As DataSet = New DataSet With {.DataSetName = "VDMData"}

                    'Add Tables to datasets
                    If IsVoVDataset = False Or CurrentReportStored.VoVSettings.UnionAll = True Then
                        ' With MultiQuery set, copies of the MultiQueryDS tables take the place of
                        ' the Details/Summary pair, and dtData1 and dtData2 are not added.
                        If GlobalVars.RunInfo.MultiQuery = True Then
                            For iTables As Integer = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables.Count - 1
                                DataSet.Tables.Add(GlobalVars.RunInfo.MultiQueryDS.Tables(iTables).Copy())
                            Next
                        Else
                            DataSet.Tables.Add(dtData1)
                            DataSet.Tables.Add(dtData2)
                        End If

                    Else
                        ' add VoV tables to Dataset
                        For iTables As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            DataSet.Tables.Add(GlobalVars.dsVoV.Tables(iTables).Copy)
                        Next
                        ' add additional VoV tables to VDMData dataset for VDMData Reports
                        If CurrentReportStored.ReportTables.Count > 0 Then
                            Dim dtData As DataTable
                            dtData = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                            dtData.TableName = "VoV_Data"
                            DataSet.Tables.Add(dtData)
                        End If

                    End If

                    If CurrentReportStored.TransposeDetail = True Then
                        Dim dtData As DataTable
                        dtData = GlobalVars.AppConnections.BindingTableFilteredTransposed.Copy()
                        dtData.TableName = "Details_Transposed"
                        ' This test uses the view's own IsVoV and VoVOption rather than
                        ' IsVoVDataset. Both branches add the table, so it is left out only when
                        ' the view is VoV, UnionAll is off, VoVOption is not "SingleSummary" and
                        ' there are no ReportTables.
                        If Not CurrentReportStored.IsVoV Or CurrentReportStored.VoVSettings.UnionAll = True Or CurrentReportStored.VoVOption = "SingleSummary" Then
                            DataSet.Tables.Add(dtData)
                        ElseIf CurrentReportStored.ReportTables.Count > 0 Then
                            DataSet.Tables.Add(dtData)
                        End If
                    End If
                    ' Follows the same inclusion rule as Details_Transposed, but uses the summary
                    ' transposed table.
                    If CurrentReportStored.TransposeSummary = True Then
                        Dim dtData As DataTable
                        dtData = GlobalVars.AppConnections.BindingTableSummaryTransposed.Copy()
                        dtData.TableName = "Summary_Transposed"
                        If Not CurrentReportStored.IsVoV Or CurrentReportStored.VoVSettings.UnionAll = True Or CurrentReportStored.VoVOption = "SingleSummary" Then
                            DataSet.Tables.Add(dtData)
                        ElseIf CurrentReportStored.ReportTables.Count > 0 Then
                            DataSet.Tables.Add(dtData)
                        End If
                    End If

                    UpdateReportDatasources(DataSet, "Multi", Report)

                ' "Decile" and any unlisted value leave the report's data sources unchanged, but
                ' the parameter pass below still runs.
                Case "Decile"

            End Select
        Catch ex As Exception
            ' Rethrows to the caller, so the parameter pass is skipped when building the dataset
            ' fails.
            Throw
        End Try


        'run through parameters and update them in Report Documents

        Try
            ' For each report parameter, the first matching view parameter sets its value and Exit
            ' For stops the search. A report parameter with no match keeps its old value.
            For i As Integer = 0 To Report.Parameters.Count - 1
                For p = 0 To CurrentReportStored.Parameters.Count - 1
                    Dim ReportingParam As ViewParameter = CurrentReportStored.Parameters(p)
                    ' When CheckFRVersion is True, an empty description is permanently relabelled
                    ' as view-level, so the report is changed. This runs inside the inner loop, so
                    ' it happens only when the view has at least one parameter.
                    If Report.Parameters(i).Description = "" And VDMMain.CheckFRVersion Then Report.Parameters(i).Description = "View Level Parameter"

                    If Report.Parameters(i).Description = "View Level Parameter" Then

                        If ReportingParam.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(i).Name.Replace("ViewParameter_", "") Then

                            ' For "None", "String" and "DateTime", every occurrence of
                            ' ObjectIdentifier is removed from the value. For example, with
                            ' ObjectIdentifier "'" the value "'East'" becomes "East". All other
                            ' types take Value unchanged, still as a string.
                            Select Case ReportingParam.DataType
                                Case "None"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value
                                    End If

                                Case "String"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value

                                    End If

                                Case "DateTime"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value
                                    End If

                                Case "Decimal"
                                    Report.Parameters(i).Value = ReportingParam.Value

                                Case "Integer"
                                    Report.Parameters(i).Value = ReportingParam.Value

                                Case Else
                                    Report.Parameters(i).Value = ReportingParam.Value

                            End Select

                            Exit For
                        End If

                    Else  ' set Hidden statments parameters
                        ' Hidden parameters are matched by exact name (case-insensitive), without
                        ' the "?" or prefix rewriting used for view-level ones.
                        If ReportingParam.Name = Report.Parameters(i).Name Then

                            ' The quotes are stripped and the rest is parsed as a DateTime. If
                            ' that fails, this parameter keeps its old value and the pass goes on.
                            If ReportingParam.DataType = "DateTime" Then
                                ' revert back to real date so query works on time range


                                Dim dtValue As DateTime
                                ' The parsed DateTime, not the string, is stored, so the report
                                ' parameter holds a real date.
                                If DateTime.TryParse(ReportingParam.Value.Replace("'", ""), dtValue) Then
                                    Report.Parameters(i).Value = dtValue
                                End If
                            Else
                                Report.Parameters(i).Value = ReportingParam.Value
                            End If

                            Exit For
                        End If

                    End If

                Next

            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs the same parameter pass as the end of RefreshData, but for a view passed in, and
    ''' without touching data sources. Changes to matching or type handling need to be made in both
    ''' places.
    ''' </summary>
    Private Sub UpdateParameterValues(ByVal CurrentReport As ViewInfo, ByVal Report As XtraReport)
        ' An exception anywhere ends the pass silently, leaving parameters after the failing one
        ' unchanged.
        Try
            For i As Integer = 0 To Report.Parameters.Count - 1
                For p = 0 To CurrentReport.Parameters.Count - 1
                    Dim ReportingParam As ViewParameter = CurrentReport.Parameters(p)
                    ' As in RefreshData, this relabels an empty description only when the view has
                    ' at least one parameter.
                    If Report.Parameters(i).Description = "" And VDMMain.CheckFRVersion Then Report.Parameters(i).Description = "View Level Parameter"

                    If Report.Parameters(i).Description = "View Level Parameter" Then

                        ' The names are normalised the same way as in RemoveOldViewParameters, so
                        ' a parameter kept there is the one that gets its value here.
                        If ReportingParam.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(i).Name.Replace("ViewParameter_", "") Then
                            ' set the viewlevel parameters
                            Select Case ReportingParam.DataType
                                Case "None"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value
                                    End If
                                Case "String"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value

                                    End If
                                Case "DateTime"
                                    If ReportingParam.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = ReportingParam.Value.Replace(ReportingParam.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = ReportingParam.Value
                                    End If
                                Case "Decimal"
                                    Report.Parameters(i).Value = ReportingParam.Value
                                Case "Integer"
                                    Report.Parameters(i).Value = ReportingParam.Value
                                Case Else
                                    Report.Parameters(i).Value = ReportingParam.Value
                            End Select

                            Exit For
                        End If

                    Else  ' set Hidden statments parameters

                        ' A non-view-level parameter must match the view parameter's name exactly,
                        ' apart from case.
                        If ReportingParam.Name = Report.Parameters(i).Name Then

                            ' The quotes are stripped and the rest is parsed as a DateTime. If
                            ' that fails, this parameter keeps its old value and the pass goes on.
                            If ReportingParam.DataType = "DateTime" Then
                                ' revert back to real date so query works on time range
                                Dim dtValue As DateTime
                                If DateTime.TryParse(ReportingParam.Value.Replace("'", ""), dtValue) Then
                                    Report.Parameters(i).Value = dtValue
                                End If
                            Else
                                Report.Parameters(i).Value = ReportingParam.Value
                            End If

                            Exit For
                        End If
                    End If
                Next

            Next

        Catch ex As Exception

        End Try

    End Sub

    Private Function CheckChartVersion(Report As Object) As Boolean
        Dim PresentVersion As Version = New Version(Report.Version.ToString)
        Dim CompareVersion As Version = New Version(9, 1, 0, 0)

        If PresentVersion < CompareVersion Then
            Return True
        Else

            Return False
        End If
    End Function

End Class
