' Rebuilds the data behind a DevExpress XtraReport for a view and then copies the view's parameter
' values onto the report's parameters. Both overloads pick tables by the view's
' FinishedReportDatatable, copy them into a new DataSet named "VDMData", and pass it with a mode
' name to UpdateReportDatasources. The first overload reads shared GlobalVars tables; the second
' reads a DataSet the caller supplies. Parameters are set in a separate Try, and any datasource
' error is rethrown only after that. Option Compare Text makes the string = comparisons and Select
' Case matches here case-insensitive.
Option Compare Text

Imports DevExpress.XtraReports.UI

Partial Public Class SchedulerExecution
#Region " Properties "
    ''' <summary>
    ''' The caller decides the VoV case through IsVoVDataSet; CurrentReport.IsVoV is not read here.
    ''' </summary>
    Public Overloads Sub RefreshData(ByVal UpdateList As Boolean, IsVoVDataSet As Boolean, Report As XtraReport, CurrentReport As ViewInfo)
        ' Holds a datasource failure so the parameter step still runs before the error surfaces.
        Dim refreshError As Exception = Nothing
        Try
            Select Case CurrentReport.FinishedReportDatatable
                Case "Details"
                    With GlobalVars.AppConnections.BindingTableFiltered
                        ' Copy gives a new table, so renaming it and adding it to the new DataSet
                        ' leave the shared global table alone; a table that already belongs to a
                        ' DataSet cannot be added to another.
                        Dim dt As DataTable = .Copy
                        dt.TableName = "Details"
                        Dim ds As New DataSet With {.DataSetName = "VDMData"}
                        ' Or does not short-circuit, so VoVSettings is read even when IsVoVDataSet
                        ' is False. Example: IsVoVDataSet True, UnionAll False and no ReportTables
                        ' takes the Else branch and copies each dsVoV table; with one or more
                        ' ReportTables the single filtered table is used instead.
                        If Not IsVoVDataSet Or CurrentReport.VoVSettings.UnionAll Or (IsVoVDataSet AndAlso CurrentReport.ReportTables.Count > 0) Then
                            ds.Tables.Add(dt)
                        Else
                            '----- Build the Dataset as needed -----
                            For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ' The copies keep their dsVoV names, so no table named "Details"
                                ' is added in this branch.
                                ds.Tables.Add(GlobalVars.dsVoV.Tables(i).Copy())
                            Next
                        End If
                        UpdateReportDatasources(ds, "Details", Report, CurrentReport)
                    End With
                Case "Summary"
                    With GlobalVars.dtSummaryFiltered
                        ' Same rule as Details, but the source is the filtered summary table.
                        Dim dt As DataTable = .Copy
                        dt.TableName = "Summary"
                        Dim ds As New DataSet With {.DataSetName = "VDMData"}
                        If Not IsVoVDataSet Or CurrentReport.VoVSettings.UnionAll Or (IsVoVDataSet AndAlso CurrentReport.ReportTables.Count > 0) Then
                            ds.Tables.Add(dt)
                        Else
                            '----- Build the Dataset as needed -----
                            For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ds.Tables.Add(GlobalVars.dsVoV.Tables(i).Copy())
                            Next
                        End If
                        UpdateReportDatasources(ds, "Summary", Report, CurrentReport)
                    End With
                Case "Multi"
                    With GlobalVars.AppConnections.BindingTableFiltered
                        Dim dt As DataTable = .Copy
                        dt.TableName = "Details"
                        Dim dtS As DataTable = GlobalVars.dtSummaryFiltered.Copy
                        dtS.TableName = "Summary"
                        Dim ds As New DataSet With {.DataSetName = "VDMData"}
                        ' Unlike Details and Summary, ReportTables does not route to the plain
                        ' pair here; it only decides whether VoV_Data is added below.
                        If Not IsVoVDataSet Or CurrentReport.VoVSettings.UnionAll Then
                            ' With MultiQuery set, every table of MultiQueryDS is copied under its
                            ' own name instead of the Details/Summary pair.
                            If GlobalVars.RunInfo.MultiQuery Then
                                For i As Integer = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables.Count - 1
                                    ds.Tables.Add(GlobalVars.RunInfo.MultiQueryDS.Tables(i).Copy)
                                Next
                            Else
                                ds.Tables.Add(dt)
                                ds.Tables.Add(dtS)
                            End If
                        Else
                            '----- Build the Dataset as needed -----
                            For i As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                                ds.Tables.Add(GlobalVars.dsVoV.Tables(i).Copy())
                            Next
                            ' Adds the filtered detail rows as "VoV_Data" next to the copied VoV
                            ' tables.
                            If CurrentReport.ReportTables.Count > 0 Then
                                Dim VoVDT As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy
                                VoVDT.TableName = "VoV_Data"
                                ds.Tables.Add(VoVDT)
                            End If
                        End If
                        UpdateReportDatasources(ds, "Multi", Report, CurrentReport)
                    End With
                ' Decile, like any value no Case matches, sets no datasource; parameters are still
                ' applied.
                Case "Decile"
            End Select
        Catch ex As Exception
            refreshError = ex
        End Try
        '----- Set the Parameters
        Try
            ' This runs in its own Try, so parameters are still set even if building the
            ' datasources failed; that failure is raised once they are set.
            For p As Integer = 0 To Report.Parameters.Count - 1
                ' For each report parameter the view parameters are scanned, and Exit For stops at
                ' the first match, so earlier view parameters win over later ones with the same
                ' name.
                For i As Integer = 0 To CurrentReport.Parameters.Count - 1
                    Dim vp As ViewParameter = CurrentReport.Parameters(i)
                    ' And evaluates CheckFRVersion even when the description is not blank. A blank
                    ' description becomes "View Level Parameter" when CheckFRVersion is True,
                    ' sending the parameter through the name-mapped branch below.
                    If Report.Parameters(p).Description = "" And VDMMain.CheckFRVersion Then Report.Parameters(p).Description = "View Level Parameter"
                    If Report.Parameters(p).Description = "View Level Parameter" Then
                        ' Example: view parameter "Start Date?" becomes "Start_Date", and report
                        ' parameter "ViewParameter_Start_Date" becomes "Start_Date", so they
                        ' match.
                        If vp.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(p).Name.Replace("ViewParameter_", "") Then
                            Select Case vp.DataType
                                Case "None"
                                    ' For None, String and DateTime, each occurrence of
                                    ' ObjectIdentifier is removed from the value. Example: value
                                    ' "'abc'" with identifier "'" gives abc. The DateTime case
                                    ' assigns that string without parsing.
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                Case "String"
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                Case "DateTime"
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                ' Decimal, Integer and any other type assign the raw string, so
                                ' conversion is left to the report parameter.
                                Case "Decimal"
                                    Report.Parameters(p).Value = vp.Value
                                Case "Integer"
                                    Report.Parameters(p).Value = vp.Value
                                Case Else
                                    Report.Parameters(p).Value = vp.Value
                            End Select
                            Exit For
                        End If
                    Else
                        ' Outside the view-level branch, names are compared as they stand, with no
                        ' prefix or character mapping.
                        If vp.Name = Report.Parameters(p).Name Then
                            If vp.DataType = "DateTime" Then
                                ' Single quotes are stripped before the string is parsed as a
                                ' DateTime. A value that fails to parse keeps the parameter's old
                                ' value, and the remaining report parameters are still set.
                                Dim tempDate As DateTime
                                If DateTime.TryParse(vp.Value.Replace("'", ""), tempDate) Then Report.Parameters(p).Value = tempDate
                            Else
                                Report.Parameters(p).Value = vp.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            Throw
        End Try
        ' The datasource error caught above is raised only once all parameters have been set.
        If refreshError IsNot Nothing Then Throw refreshError
    End Sub
    ''' <summary>
    ''' This overload takes its data from Datasource, where table 0 is the detail and table 1 is the
    ''' summary. Its parameters come from Parameters rather than CurrentReport.Parameters.
    ''' </summary>
    Public Overloads Sub RefreshData(ByVal CurrentReport As ViewInfo, ByVal Datasource As DataSet, ByVal Report As XtraReport)
        ' Same pattern as the first overload: a datasource failure is held until parameters are
        ' set.
        Dim refreshError As Exception = Nothing
        '----- Setup the Report Datasources
        Try
            Select Case CurrentReport.FinishedReportDatatable
                Case "Details"
                    ' Datasource must hold at least one table; otherwise the error is stored and
                    ' rethrown after parameters are set.
                    Dim dt As DataTable = Datasource.Tables(0).Copy
                    dt.TableName = "Details"
                    Dim ds As New DataSet With {.DataSetName = "VDMData"}
                    If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                        ds.Tables.Add(dt)
                    Else
                        ' Only "BuildDataset" copies every source table under its own name; any
                        ' other option uses the single renamed table.
                        If CurrentReport.VoVOption = "BuildDataset" Then
                            '----- Build the Dataset as needed -----
                            For i As Integer = 0 To Datasource.Tables.Count - 1
                                ds.Tables.Add(Datasource.Tables(i).Copy())
                            Next
                        Else
                            ds.Tables.Add(dt)
                        End If
                    End If

                    UpdateReportDatasources(ds, "Details", Report, CurrentReport)

                Case "Summary"
                    ' Needs a second table; a one-table Datasource fails here and the error is
                    ' rethrown after parameters are set.
                    Dim dt As DataTable = Datasource.Tables(1).Copy
                    dt.TableName = "Summary"
                    Dim ds As New DataSet With {.DataSetName = "VDMData"}
                    If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                        ds.Tables.Add(dt)
                    Else
                        If CurrentReport.VoVOption = "BuildDataset" Then
                            '----- Build the Dataset as needed -----
                            For i As Integer = 0 To Datasource.Tables.Count - 1
                                ds.Tables.Add(Datasource.Tables(i).Copy())
                            Next
                        Else
                            ds.Tables.Add(dt)
                        End If
                    End If
                    UpdateReportDatasources(ds, "Summary", Report, CurrentReport)
                Case "Multi"
                    Dim dt As DataTable = Datasource.Tables(0).Copy
                    dt.TableName = "Details"
                    ' Starts as an empty "Summary" table, so Multi still gets a Summary table when
                    ' Datasource has only one table.
                    Dim dtS As New DataTable
                    dtS.TableName = "Summary"
                    If Datasource.Tables.Count > 1 Then
                        dtS = Datasource.Tables(1).Copy
                        dtS.TableName = "Summary"
                    End If

                    Dim ds As New DataSet With {.DataSetName = "VDMData"}
                    ' Not applies to the whole comparison (IsVoV = True). The plain
                    ' Details/Summary pair is used for non-VoV views, UnionAll, or the
                    ' "SingleSummary" option.
                    If Not CurrentReport.IsVoV = True Or CurrentReport.VoVSettings.UnionAll Or CurrentReport.VoVOption = "SingleSummary" Then
                        ds.Tables.Add(dt)
                        ds.Tables.Add(dtS)
                    Else
                        ' Otherwise every source table is copied under its own name, and the
                        ' renamed dt and dtS are not added.
                        For i As Integer = 0 To Datasource.Tables.Count - 1
                            ds.Tables.Add(Datasource.Tables(i).Copy())
                        Next
                    End If
                    UpdateReportDatasources(ds, "Multi", Report, CurrentReport)
            End Select
        Catch ex As Exception
            refreshError = ex
        End Try
        '----- Set the Parameters
        Try
            For p As Integer = 0 To Report.Parameters.Count - 1
                ' Values come from this object's own Parameters list, not from
                ' CurrentReport.Parameters.
                For i As Integer = 0 To Me.Parameters.Count - 1
                    Dim vp As ViewParameter = Parameters(i)
                    ' A blank description is tagged as view-level under CheckFRVersion, exactly as
                    ' in the first overload.
                    If Report.Parameters(p).Description = "" And VDMMain.CheckFRVersion Then Report.Parameters(p).Description = "View Level Parameter"
                    If Report.Parameters(p).Description = "View Level Parameter" Then
                        ' Same name mapping as the first overload: "?" removed and spaces turned
                        ' to underscores, against the name without the "ViewParameter_" prefix.
                        If vp.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(p).Name.Replace("ViewParameter_", "") Then
                            Select Case vp.DataType
                                Case "None"
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                Case "String"
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                Case "DateTime"
                                    If vp.ObjectIdentifier <> "" Then Report.Parameters(p).Value = vp.Value.Replace(vp.ObjectIdentifier, "") Else Report.Parameters(p).Value = vp.Value
                                Case "Decimal"
                                    Report.Parameters(p).Value = vp.Value
                                Case "Integer"
                                    Report.Parameters(p).Value = vp.Value
                                Case Else
                                    Report.Parameters(p).Value = vp.Value
                            End Select
                            Exit For
                        End If
                    Else
                        If vp.Name = Report.Parameters(p).Name Then
                            If vp.DataType = "DateTime" Then
                                Dim tempDate As DateTime
                                ' Single quotes are stripped before parsing; a value that fails to
                                ' parse leaves the parameter unchanged.
                                If DateTime.TryParse(vp.Value.Replace("'", ""), tempDate) Then Report.Parameters(p).Value = tempDate
                            Else
                                Report.Parameters(p).Value = vp.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' A parameter failure propagates here, and a stored datasource error is then not
            ' raised.
            Throw
        End Try
        ' The datasource error is raised only after every parameter has been processed.
        If refreshError IsNot Nothing Then Throw refreshError
    End Sub
#End Region

End Class
