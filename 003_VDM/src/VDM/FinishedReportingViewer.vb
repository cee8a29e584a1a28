' Shows a finished report for the current view in a ribbon print-preview form, and returns control
' to the main window when the form closes. On load it counts the use, picks the form icon, sets
' the VoV flag from the current view's settings and then calls LoadReport. RefreshData copies data
' held on gcMain into a fresh DataSet named FRV, picks tables by the view's
' FinishedReportDatatable setting and the VoV flag, passes the set to SetReportDatasource, and
' then copies the view's parameter values onto the report's parameters. RemoveUnusedParameters
' uses the same name matching to drop selection-formula parameters the view does not define.
' Option Compare Text makes every =, <> and Select Case string test here case-insensitive, while
' String.Replace calls stay case-sensitive.
Option Compare Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview


Namespace VDM
Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Ribbon page, its eight print-preview groups and the status bar that together form the
    ''' preview UI of this RibbonForm.
    ''' </summary>
    Friend WithEvents RibbonPage1 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage
    Friend WithEvents PrintPreviewRibbonPageGroup1 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup3 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup4 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup5 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup6 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup7 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup8 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar

    ''' <summary>
    ''' Starts False and can be set True only in the Load handler; RefreshData reads it to choose
    ''' between one copied table and copies of every table in gcMain.VoVDataset.
    ''' </summary>
    Private VoV As Boolean
    Private vovReport As DevExpress.XtraReports.UI.XtraReport

    Private Sub FinishedReportingViewer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' In report-only mode the flag is set before VDMMain.Close runs, so anything reading it
        ' during that close already sees True; otherwise the main window stays open and its
        ' navigation moves to the view item.
        If gcMain.RunReportOnly Then
            gcMain.ExitApplication = True
            VDMMain.Close()
        Else
            VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        End If
    End Sub

    Private Sub FinishedReportingViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The usage counter goes up before anything that can fail, so a load that later errors
            ' is still counted.
            gcMain.Usage.FinishedReportsViewer += 1
            Select Case Application.ProductName
                Case ""
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case ""
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = My.Resources.VDMv7
            End Select

            ' VoV is only ever switched on here, never off, and it is settled before LoadReport
            ' runs.
            If System.IO.Path.GetExtension(gcMain.ViewFileName).ToUpper = "" Then
                If gcMain.gcReportingNew1.VoV.VoVOption = "" Then VoV = True
            ElseIf gcMain.gcReportingNew1.IsVoV Then
                If gcMain.gcReportingNew1.VoV.VoVOption = "" Then VoV = True
            End If

            LoadReport()
        Catch ex As Exception
            ' Any failure in this handler, including inside LoadReport, is only shown in a message
            ' box titled with the form's caption, and the form stays open.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub RemoveUnusedParameters(ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        Dim mViewInfo As ViewInfo = gcMain.gcReportingNew1.ReturnView
        ' Walk backwards so RemoveAt(i) only shifts parameters already checked. If the view has no
        ' parameters, found stays False and every selection formula parameter is removed.
        For i As Integer = Report.Parameters.Count - 1 To 0 Step -1
            ' found starts True for ordinary parameters, so only parameters described as
            ' SelectionFormula can be removed.
            Dim found As Boolean = Report.Parameters(i).Description <> "SelectionFormula"
            For x As Integer = 0 To mViewInfo.Parameters.Count - 1
                Dim mViewParameter As ViewParameter = mViewInfo.Parameters(x)
                If Report.Parameters(i).Description = "SelectionFormula" Then
                    ' Example: view parameter AgeDateIntervalParam becomes Age and matches report
                    ' parameter SelectionFormula_Age, while StartDateParam becomes StartIs Between
                    ' and matches SelectionFormula_StartIs Between.
                    Dim formulaName As String = mViewParameter.Name.Replace("DateIntervalParam", "")
                    formulaName = formulaName.Replace("DateParam", "Is Between")
                    If formulaName = Report.Parameters(i).Name.Replace("SelectionFormula_", "") Then
                        found = True
                        Exit For
                    End If
                Else
                    ' A parameter that is not a selection formula is always kept.
                    found = True
                End If
            Next
            If Not found Then Report.Parameters.RemoveAt(i)
        Next
    End Sub

    Public Sub RefreshData(ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        Dim mViewInfo As ViewInfo = gcMain.gcReportingNew1.ReturnView
        Try
            ' A FinishedReportDatatable value that matches no case sets no data source, but the
            ' parameter loop below still runs. Every table is a copy, so binding the report never
            ' touches the tables kept on gcMain.
            Select Case mViewInfo.FinishedReportDatatable
                Case "BindingTableFiltered"
                    Dim BindingTable As DataTable
                    BindingTable = gcMain.ReportingData.BindingTableFiltered.Copy
                    BindingTable.TableName = "BindingTableFiltered"
                    Dim dsclone As New DataSet
                    dsclone.DataSetName = "FRV"

                    ' Or does not short-circuit, so mViewInfo.VoVSettings is read even when VoV is
                    ' False. Example: VoV True, UnionAll False and two report tables gives the
                    ' single filtered table; with zero report tables, every VoVDataset table is
                    ' copied instead.
                    If Not VoV Or mViewInfo.VoVSettings.UnionAll Or (VoV = True AndAlso mViewInfo.ReportTables.Count > 0) Then
                        dsclone.Tables.Add(BindingTable)
                    Else
                        For I As Integer = 0 To gcMain.VoVDataset.Tables.Count - 1
                            dsclone.Tables.Add(gcMain.VoVDataset.Tables(I).Copy)
                        Next
                    End If
                    SetReportDatasource(dsclone, "BindingTableFiltered", Report)

                Case "localReportTable"
                    Dim tmp As DataTable
                    tmp = gcMain.localReportTable.Copy
                    tmp.TableName = "localReportTable"
                    Dim dsclone As New DataSet
                    dsclone.DataSetName = "FRV"
                    ' Same choice as the BindingTableFiltered case, but based on the local report
                    ' table.
                    If Not VoV Or mViewInfo.VoVSettings.UnionAll Or (VoV = True AndAlso mViewInfo.ReportTables.Count > 0) Then
                        dsclone.Tables.Add(tmp)
                    Else
                        For I As Integer = 0 To gcMain.VoVDataset.Tables.Count - 1
                            dsclone.Tables.Add(gcMain.VoVDataset.Tables(I).Copy)
                        Next
                    End If

                    SetReportDatasource(dsclone, "localReportTable", Report)
                Case "ReportManagerDetailTable"

                    Dim TempBindingTable As DataTable
                    Dim TempDesignBindingTable As DataTable

                    TempBindingTable = gcMain.ReportingData.BindingTableFiltered.Copy
                    TempBindingTable.TableName = "BindingTableFiltered"


                    TempDesignBindingTable = gcMain.localReportTable.Copy
                    TempDesignBindingTable.TableName = "localReportTable"

                    Dim dsclone As New DataSet
                    dsclone.DataSetName = "FRV"
                    ' Unlike the other cases, report tables do not decide the branch here: with
                    ' VoV on and UnionAll off, the VoVDataset copies are used, and a ReportTable
                    ' copy of the filtered data is added when the view has report tables.
                    If Not VoV Or mViewInfo.VoVSettings.UnionAll Then
                        ' In multi-query mode, copies of every MultiQueryDS table replace the
                        ' filtered and local tables.
                        If gcMain.gcReportingNew1.MultiQuery Then
                            For I As Integer = 0 To gcMain.gcReportingNew1.MultiQueryDS.Tables.Count - 1
                                dsclone.Tables.Add(gcMain.gcReportingNew1.MultiQueryDS.Tables(I).Copy)
                            Next
                        Else
                            dsclone.Tables.Add(TempBindingTable)
                            dsclone.Tables.Add(TempDesignBindingTable)
                        End If
                    Else
                        For I As Integer = 0 To gcMain.VoVDataset.Tables.Count - 1
                            dsclone.Tables.Add(gcMain.VoVDataset.Tables(I).Copy)
                        Next
                        If mViewInfo.ReportTables.Count > 0 Then
                            Dim BindingViewerTable As DataTable
                            BindingViewerTable = gcMain.ReportingData.BindingTableFiltered.Copy
                            BindingViewerTable.TableName = "ReportTable"
                            dsclone.Tables.Add(BindingViewerTable)
                        End If
                    End If
                    ' The transposed tables test the view's own IsVoV and VoVOption rather than
                    ' the form's VoV flag. A table whose name already exists in dsclone would make
                    ' Tables.Add throw, and that error is rethrown to the caller.
                    If mViewInfo.TransposeDetail Then
                        Dim BindingTableTransposed As DataTable
                        BindingTableTransposed = gcMain.ReportingData.BindingTableFilteredTransposed.Copy
                        BindingTableTransposed.TableName = "BindingTableFilteredTransposed"
                        ' VERT views and non-VoV or UnionAll views always get the transposed
                        ' table; other VoV views get it only when they have report tables.
                        If Not mViewInfo.IsVoV Or mViewInfo.VoVSettings.UnionAll Or mViewInfo.VoVOption = "VERT" Then
                            dsclone.Tables.Add(BindingTableTransposed)
                        Else
                            If mViewInfo.ReportTables.Count > 0 Then
                                dsclone.Tables.Add(BindingTableTransposed)
                            End If
                        End If
                    End If
                    ' Same rule as the transposed detail table, applied to the transposed summary
                    ' table.
                    If mViewInfo.TransposeSummary Then
                        Dim BindingTableSummaryTransposed As DataTable
                        BindingTableSummaryTransposed = gcMain.ReportingData.BindingTableSummaryTransposed.Copy
                        BindingTableSummaryTransposed.TableName = "BindingTableSummaryTransposed"
                        If Not mViewInfo.IsVoV Or mViewInfo.VoVSettings.UnionAll Or mViewInfo.VoVOption = "VERT" Then
                            dsclone.Tables.Add(BindingTableSummaryTransposed)
                        Else
                            If mViewInfo.ReportTables.Count > 0 Then
                                dsclone.Tables.Add(BindingTableSummaryTransposed)
                            End If
                        End If
                    End If
                    SetReportDatasource(dsclone, "ReportManagerDetailTable", Report)
            End Select
        Catch ex As Exception
            Throw
        End Try

        ' Reached only when building the data source succeeded.
        Try
            ' Each report parameter takes its value from the first view parameter that matches it;
            ' Exit For stops later view parameters with the same name from overwriting it. An
            ' exception here ends the assignment without being reported, and parameters already
            ' set keep their new values.
            For i = 0 To Report.Parameters.Count - 1
                For x As Integer = 0 To mViewInfo.Parameters.Count - 1
                    Dim mViewParameter As ViewParameter = mViewInfo.Parameters(x)
                    If Report.Parameters(i).Description = "" And VDMMain.CheckFRVersion Then Report.Parameters(i).Description = "SelectionFormula"
                    If Report.Parameters(i).Description = "SelectionFormula" Then
                        Dim formulaName As String = mViewParameter.Name.Replace("DateIntervalParam", "")
                        formulaName = formulaName.Replace("DateParam", "Is Between")
                        ' Uses the same name translation as RemoveUnusedParameters, so a parameter
                        ' that survives there finds its value here.
                        If formulaName = Report.Parameters(i).Name.Replace("SelectionFormula_", "") Then
                            ' Only DateRange, CheckList and Interval values have the
                            ' ObjectIdentifier removed, and Replace strips every occurrence, not
                            ' just a leading one; all other data types get the raw value.
                            Select Case mViewParameter.DataType
                                Case "DateRange"
                                    If mViewParameter.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = mViewParameter.Value.Replace(mViewParameter.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = mViewParameter.Value
                                    End If

                                Case "CheckList"
                                    If mViewParameter.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = mViewParameter.Value.Replace(mViewParameter.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = mViewParameter.Value
                                    End If
                                Case "Interval"
                                    If mViewParameter.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = mViewParameter.Value.Replace(mViewParameter.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = mViewParameter.Value
                                    End If
                                Case "Date"
                                    Report.Parameters(i).Value = mViewParameter.Value
                                Case "Text"
                                    Report.Parameters(i).Value = mViewParameter.Value
                                Case Else
                                    Report.Parameters(i).Value = mViewParameter.Value
                            End Select
                            Exit For
                        End If
                    Else
                        ' Ordinary parameters match on the full name, compared case-insensitively
                        ' under Option Compare Text.
                        If mViewParameter.Name = Report.Parameters(i).Name Then
                            If mViewParameter.DataType = "Interval" Then
                                ' The marker is removed and the rest is parsed as a Date using
                                ' the current culture. Text that is not a date keeps the old
                                ' value, and the remaining parameters are still set.
                                Dim RepDatetime As Date
                                If Date.TryParse(mViewParameter.Value.Replace("__ROW_COL_ID__", ""), RepDatetime) Then Report.Parameters(i).Value = RepDatetime
                            Else
                                Report.Parameters(i).Value = mViewParameter.Value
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
    ''' Version parsing throws unless the text has the form major.minor with optional build and
    ''' revision. Example: 8.3 returns True and 10.0 returns False; plain 9.1 also returns True,
    ''' because its missing build and revision count as -1 and sort below 9.1.0.0.
    ''' </summary>
    Private Function isFROldVersion(obj) As Boolean
        Dim FRVer As Version = New Version(CallByName(obj, "", CallType.Get).ToString)
        Dim FRNewVersion As Version = New Version(9, 1, 0, 0)
        If FRVer < FRNewVersion Then Return True
        Return False
    End Function

End Class

End Namespace
