' Builds the preview data behind the finished-report designer and binds it to the open report and
' its subreports. RefreshDataPreview rebuilds the shared ReportDataSet from the filtered detail,
' summary, multi-query or view-of-views tables, choosing by the view's FinishedReportDatatable
' setting, and then copies view parameter values into the report. UpdateSubReports reads that same
' ReportDataSet and gives each subreport its own copy, so it must run after RefreshDataPreview.
' UpdateFRPreview drives the reload: it offers to save changes, closes every designer document,
' rereads the report layout, fills its data and reopens it. Option Compare Text makes every =
' string comparison here case-insensitive, so "details" and "Details" select the same branch.
Option Compare Text

Imports System.Data.SqlTypes
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports System.IO
Imports System.Drawing.Printing
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSpreadsheet.Mouse
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports DevExpress.XtraRichEdit.Layout
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports DevExpress.AIIntegration.Designer
Imports DevExpress.AIIntegration.Reporting.Prompts
Imports DevExpress.AIIntegration

Partial Public Class FinishedReporting
    Inherits RibbonForm
    Implements IFinishedReportDesignerBridgitHost, IFinishedReportDesignerAsyncContextHost


    ''' <summary>
    ''' For each subreport control in the active designer report, this loads the layout the view
    ''' links to that control, binds it to its own copy of ReportDataSet and applies the view
    ''' parameters. ReportDataSet is read as it stands, so RefreshDataPreview must already have
    ''' filled it.
    ''' </summary>
    Private Sub UpdateSubReports()
        For ctlCountSub As Integer = 0 To DirectCast(ReportDesigner1.ActiveDesignPanel.Report, XtraReport).Container.Components.Count - 1
            If TypeOf DirectCast(ReportDesigner1.ActiveDesignPanel.Report, XtraReport).Container.Components(ctlCountSub) Is XRSubreport Then

                Dim CurrentSub As XRSubreport = DirectCast(DirectCast(ReportDesigner1.ActiveDesignPanel.Report, XtraReport).Container.Components(ctlCountSub), XRSubreport)
                ' This starts as an empty report. If no layout below matches, or the matching
                ' layout has no content, the empty report is still bound and assigned as the
                ' source.
                Dim NewSubReport As New XtraReport

                ' Every subreport reads the same view, GlobalVars.RunInfo.ReturnView, for its
                ' links, layouts and parameters.
                Dim CurrentInfo As ViewInfo = GlobalVars.RunInfo.ReturnView

                ' When no entry names this control, a freshly created link is kept, and the
                ' matching below then compares against that default link's fields.
                Dim CurrentSubLink As New SubReportLink
                For ctlCount As Integer = 0 To CurrentInfo.SubReportLinks.Count - 1
                    If CurrentInfo.SubReportLinks(ctlCount).SubReport = CurrentSub.Name Then
                        CurrentSubLink = CurrentInfo.SubReportLinks(ctlCount)
                        Exit For
                    End If
                Next
                ' The loop has no Exit For, so when several entries match, the last one loaded
                ' wins.
                For ctlCount1 As Integer = 0 To CurrentInfo.SubReports.Count - 1
                    ' The first test needs the exact name. The second also accepts a name after
                    ' every character other than word characters, backslashes and hyphens is
                    ' stripped, so "Sales Summary (2)" becomes "SalesSummary2".
                    If CurrentSub.Name = CurrentSubLink.SubReport And CurrentInfo.SubReports(ctlCount1).Name = CurrentSubLink.Report Then
                        ' A layout is loaded only when its stored report data holds at least one
                        ' element.
                        If CurrentInfo.SubReports(ctlCount1).Report.Count > 0 Then

                            NewSubReport = ReportLayoutLoader.LoadReportXtraReport(CurrentInfo.SubReports(ctlCount1).Report)
                            NewSubReport.Name = CurrentSubLink.Report
                        End If

                    ElseIf CurrentSub.Name = CurrentSubLink.SubReport And Regex.Replace(CurrentInfo.SubReports(ctlCount1).Name, "[^\w\\-]", "") = CurrentSubLink.Report Then
                        If CurrentInfo.SubReports(ctlCount1).Report.Count > 0 Then

                            NewSubReport = ReportLayoutLoader.LoadReportXtraReport(CurrentInfo.SubReports(ctlCount1).Report)
                            NewSubReport.Name = CurrentSubLink.Report
                        End If
                    End If
                Next

                ' Each subreport gets its own full copy of the schema and rows, so binding works
                ' on a separate data set rather than the one the main report uses.
                Dim DataSetNew As DataSet = ReportDataSet.Copy
                Dim SubDatatable As String = CurrentInfo.FinishedReportDatatable
                ' Any value other than these three names leaves the subreport unbound, but its
                ' parameters are still set and it is still assigned as the source.
                If SubDatatable = "Details" Then
                    UpdateReportDatasources(DataSetNew, "Details", NewSubReport, CurrentInfo)

                ElseIf SubDatatable = "Summary" Then
                    UpdateReportDatasources(DataSetNew, "Summary", NewSubReport, CurrentInfo)

                ElseIf SubDatatable = "Multi" Then
                    UpdateReportDatasources(DataSetNew, "Multi", NewSubReport, CurrentInfo)
                End If

                ' Parameters are set on the new report object before it becomes the control's
                ' ReportSource.
                SetParameters(NewSubReport)
                CurrentSub.ReportSource = NewSubReport

            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns the Member of the first component whose Name matches, compared case-insensitively
    ''' under Option Compare Text. It returns an empty string when no component matches.
    ''' </summary>
    Private Function GetDataMember(ByVal Components As List(Of ComponentInfo), Type As String, Name As String)
        Dim DataMember As String = ""
        For ctl As Integer = 0 To Components.Count - 1
            If Components(ctl).Name = Name Then
                Return Components(ctl).Member
            End If
        Next
        Return DataMember
    End Function

    ''' <summary>
    ''' Copies values from the current view's parameters into the report's parameters. Each report
    ''' parameter takes the first view parameter that matches it, and the scan then stops.
    ''' </summary>
    Private Sub SetParameters(ByVal Report As XtraReport)
        Dim CurrentInfo As ViewInfo = GlobalVars.RunInfo.ReturnView

        For ctlParams As Integer = 0 To Report.Parameters.Count - 1
            For ctlCheck As Integer = 0 To CurrentInfo.Parameters.Count - 1
                Dim Params As ViewParameter = CurrentInfo.Parameters(ctlCheck)

                ' Parameters described as view-level are matched by a normalised name, and all
                ' others need the exact name. A view-level parameter that matches nothing keeps
                ' its value and is never tried by exact name.
                If Report.Parameters(ctlParams).Description = "View Level Parameter" Then

                    ' Example: view parameter "Start Date?" becomes "Start_Date", and report
                    ' parameter "ViewParameter_Start_Date" also becomes "Start_Date", so they
                    ' match.
                    If Params.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(ctlParams).Name.Replace("ViewParameter_", "") Then

                        Dim ParamValue As String = Params.Value
                        ' The None, String and DateTime types strip the ObjectIdentifier text from
                        ' the value. DateTime, Decimal and Integer also change the report
                        ' parameter's type. Any other data type assigns the raw value and leaves
                        ' the type unchanged.
                        Select Case Params.DataType
                            Case "None"
                                If Params.ObjectIdentifier <> "" Then
                                    ParamValue = Params.Value.Replace(Params.ObjectIdentifier, "")
                                Else
                                    ParamValue = Params.Value

                                End If
                            Case "String"
                                If Params.ObjectIdentifier <> "" Then
                                    ParamValue = Params.Value.Replace(Params.ObjectIdentifier, "")
                                Else
                                    ParamValue = Params.Value

                                End If

                            Case "DateTime"
                                If Params.ObjectIdentifier <> "" Then
                                    ParamValue = Params.Value.Replace(Params.ObjectIdentifier, "")
                                Else
                                    ParamValue = Params.Value
                                End If

                                Report.Parameters(ctlParams).Type = GetType(DateTime)
                            Case "Decimal"
                                ParamValue = Params.Value

                                Report.Parameters(ctlParams).Type = GetType(Decimal)

                            Case "Integer"

                                ParamValue = Params.Value

                                Report.Parameters(ctlParams).Type = GetType(Integer)

                        End Select
                        ' The value is assigned as a string, even when the type was just set to
                        ' DateTime, Decimal or Integer.
                        Report.Parameters(ctlParams).Value = ParamValue
                        Exit For
                    End If

                ElseIf Params.Name = Report.Parameters(ctlParams).Name Then

                    Report.Parameters(ctlParams).Value = Params.Value
                    Exit For

                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds ReportDataSet from scratch, which drops any tables from an earlier preview, then
    ''' binds Report to it and applies the view parameters. A FinishedReportDatatable value other
    ''' than Details, Summary or Multi leaves the data set empty and the report unbound.
    ''' </summary>
    Public Sub RefreshDataPreview(ByVal CurrentReport As ViewInfo, ByVal Report As XtraReport)
        Try

            ReportDataSet = New DataSet With {
                .DataSetName = "VDMData"
            }

            Dim SubDatatable As String = CurrentReport.FinishedReportDatatable
            If SubDatatable = "Details" Then

                ' Clone copies only the columns, so the rows are copied by hand below. The clone
                ' keeps the column order, which lets values move across by index.
                Dim WorkTable As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Clone
                WorkTable.TableName = "Details"
                ' Caps the preview at 100 rows. A source of 250 rows yields 100, one of 40 rows
                ' exits when the index reaches 40, and an empty source yields a table with columns
                ' but no rows.
                For ctlDetails As Integer = 0 To 99
                    If ctlDetails > GlobalVars.AppConnections.BindingTableFiltered.Rows.Count - 1 Then
                        Exit For
                    End If
                    Dim NewRow As DataRow = WorkTable.NewRow
                    Dim OldRow As DataRow = GlobalVars.AppConnections.BindingTableFiltered.Rows(ctlDetails)
                    For ctlColumn As Integer = 0 To GlobalVars.AppConnections.BindingTableFiltered.Columns.Count - 1
                        NewRow(ctlColumn) = OldRow(ctlColumn)
                    Next

                    WorkTable.Rows.Add(NewRow)

                Next

                ' A plain view or a union view uses the single filtered table. A view of views
                ' with BuildDataset instead gets one capped copy of each table in dsVoV, keeping
                ' their own names. Any other option falls back to the single table.
                If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                    ReportDataSet.Tables.Add(WorkTable)
                Else
                    If CurrentReport.VoVOption = "BuildDataset" Then
                        For ctlCount As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1

                            ' Tables are cloned or copied rather than added directly, because a
                            ' DataTable can belong to only one DataSet at a time.
                            Dim WorkTable1 As DataTable = GlobalVars.dsVoV.Tables(ctlCount).Clone
                            For ctlDetails As Integer = 0 To 99
                                If ctlDetails > GlobalVars.dsVoV.Tables(ctlCount).Rows.Count - 1 Then
                                    Exit For
                                End If
                                Dim NewRow As DataRow = WorkTable1.NewRow
                                Dim OldRow As DataRow = GlobalVars.dsVoV.Tables(ctlCount).Rows(ctlDetails)
                                For ctlColumn As Integer = 0 To GlobalVars.dsVoV.Tables(ctlCount).Columns.Count - 1

                                    NewRow(ctlColumn) = OldRow(ctlColumn)
                                Next

                                WorkTable1.Rows.Add(NewRow)

                            Next

                            ReportDataSet.Tables.Add(WorkTable1)
                        Next
                    Else
                        ReportDataSet.Tables.Add(WorkTable)
                    End If
                End If

                UpdateReportDatasources(ReportDataSet, "Details", Report, CurrentReport)

            ElseIf SubDatatable = "Summary" Then

                ' Unlike Details, the summary is copied whole with all its rows, so it is not
                ' capped at 100. The dsVoV copies below are not capped either.
                Dim WorkTable As DataTable = GlobalVars.dtSummaryFiltered.Copy
                WorkTable.TableName = "Summary"

                If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                    ReportDataSet.Tables.Add(WorkTable)
                Else
                    If CurrentReport.VoVOption = "BuildDataset" Then
                        For ctlCount As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            ReportDataSet.Tables.Add(GlobalVars.dsVoV.Tables(ctlCount).Copy)
                        Next
                    Else
                        ReportDataSet.Tables.Add(WorkTable)
                    End If
                End If


                UpdateReportDatasources(ReportDataSet, "Summary", Report, CurrentReport)

            ElseIf SubDatatable = "Multi" Then

                ' Multi first prepares capped Details and Summary tables, but they are added only
                ' when no multi-query result replaces them.
                Dim WorkTable As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Clone
                WorkTable.TableName = "Details"
                For ctlDetails As Integer = 0 To 99
                    If ctlDetails > GlobalVars.AppConnections.BindingTableFiltered.Rows.Count - 1 Then
                        Exit For
                    End If
                    Dim NewRow As DataRow = WorkTable.NewRow
                    Dim OldRow As DataRow = GlobalVars.AppConnections.BindingTableFiltered.Rows(ctlDetails)
                    For ctlColumn As Integer = 0 To GlobalVars.AppConnections.BindingTableFiltered.Columns.Count - 1

                        NewRow(ctlColumn) = OldRow(ctlColumn)
                    Next

                    WorkTable.Rows.Add(NewRow)

                Next

                Dim WorkTable1 As DataTable = GlobalVars.dtSummaryFiltered.Clone
                WorkTable1.TableName = "Summary"
                For ctlSummary As Integer = 0 To 99
                    If ctlSummary > GlobalVars.dtSummaryFiltered.Rows.Count - 1 Then
                        Exit For
                    End If
                    Dim NewRow As DataRow = WorkTable1.NewRow
                    Dim OldRow As DataRow = GlobalVars.dtSummaryFiltered.Rows(ctlSummary)
                    For ctlColumn As Integer = 0 To GlobalVars.dtSummaryFiltered.Columns.Count - 1

                        NewRow(ctlColumn) = OldRow(ctlColumn)
                    Next

                    WorkTable1.Rows.Add(NewRow)

                Next

                ' SingleSummary also takes this path. With MultiQuery on, every table of
                ' MultiQueryDS is copied, capped at 100 rows with its own name kept, and the
                ' Details and Summary tables built above are not added.
                If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Or CurrentReport.VoVOption = "SingleSummary" Then
                    If GlobalVars.RunInfo.MultiQuery Then
                        For ctlTables As Integer = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables.Count - 1


                            Dim WorkTable2 As DataTable = GlobalVars.RunInfo.MultiQueryDS.Tables(ctlTables).Clone

                            For ctlDetails As Integer = 0 To 99
                                If ctlDetails > GlobalVars.RunInfo.MultiQueryDS.Tables(ctlTables).Rows.Count - 1 Then
                                    Exit For
                                End If
                                Dim NewRow As DataRow = WorkTable2.NewRow
                                Dim OldRow As DataRow = GlobalVars.RunInfo.MultiQueryDS.Tables(ctlTables).Rows(ctlDetails)
                                For ctlColumn As Integer = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables(ctlTables).Columns.Count - 1

                                    NewRow(ctlColumn) = OldRow(ctlColumn)
                                Next

                                WorkTable2.Rows.Add(NewRow)

                            Next

                            ReportDataSet.Tables.Add(WorkTable2)
                        Next

                    Else
                        ReportDataSet.Tables.Add(WorkTable)
                        ReportDataSet.Tables.Add(WorkTable1)
                    End If


                Else
                    ' Any view-of-views option other than SingleSummary lands here, whether or not
                    ' it is BuildDataset, and gets capped copies of each dsVoV table.
                    For ctlCount As Integer = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim WorkTable2 As DataTable = GlobalVars.dsVoV.Tables(ctlCount).Clone
                        For ctlDetails As Integer = 0 To 99
                            If ctlDetails > GlobalVars.dsVoV.Tables(ctlCount).Rows.Count - 1 Then
                                Exit For
                            End If
                            Dim NewRow As DataRow = WorkTable2.NewRow
                            Dim OldRow As DataRow = GlobalVars.dsVoV.Tables(ctlCount).Rows(ctlDetails)
                            For ctlColumn As Integer = 0 To GlobalVars.dsVoV.Tables(ctlCount).Columns.Count - 1

                                NewRow(ctlColumn) = OldRow(ctlColumn)
                            Next

                            WorkTable2.Rows.Add(NewRow)

                        Next

                        ReportDataSet.Tables.Add(WorkTable2)
                    Next


                End If


                UpdateReportDatasources(ReportDataSet, "Multi", Report, CurrentReport)
            End If
        Catch ex As Exception
            MessageBox.Show("The report data could not be loaded: " & ex.Message)
        End Try
        ' Any failure while building the data set above is shown. ReportDataSet may then hold
        ' only some tables and the report may be left unbound, but parameter values are still
        ' applied here.
        Try
            ' This pass differs from SetParameters: it sets no parameter types and assigns the
            ' value for every data type, including ones not listed. Any exception not handled
            ' inside is caught without a message, and the parameters not yet reached keep their
            ' values.
            For ctlParams As Integer = 0 To Report.Parameters.Count - 1
                For ctlCheck As Integer = 0 To CurrentReport.Parameters.Count - 1
                    Dim Params As ViewParameter = CurrentReport.Parameters(ctlCheck)

                    ' When VDMMain.CheckFRVersion is true, a parameter with no description is
                    ' marked view-level, which changes the report itself. It is then matched by
                    ' the normalised name below, so "ViewParameter_Region" or plain "Region"
                    ' matches view parameter "Region?".
                    If Report.Parameters(ctlParams).Description = "" And VDMMain.CheckFRVersion Then
                        Report.Parameters(ctlParams).Description = "View Level Parameter"
                    End If

                    If Report.Parameters(ctlParams).Description = "View Level Parameter" Then

                        If Params.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(ctlParams).Name.Replace("ViewParameter_", "") Then

                            Select Case Params.DataType
                                Case "None"
                                    If Params.ObjectIdentifier <> "" Then
                                        Report.Parameters(ctlParams).Value = Params.Value.Replace(Params.ObjectIdentifier, "")

                                    Else

                                        Report.Parameters(ctlParams).Value = Params.Value

                                    End If
                                Case "String"
                                    If Params.ObjectIdentifier <> "" Then
                                        Report.Parameters(ctlParams).Value = Params.Value.Replace(Params.ObjectIdentifier, "")

                                    Else

                                        Report.Parameters(ctlParams).Value = Params.Value

                                    End If

                                Case "DateTime"
                                    If Params.ObjectIdentifier <> "" Then
                                        Report.Parameters(ctlParams).Value = Params.Value.Replace(Params.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(ctlParams).Value = Params.Value
                                    End If

                                Case "Decimal"

                                    Report.Parameters(ctlParams).Value = Params.Value


                                Case "Integer"


                                    Report.Parameters(ctlParams).Value = Params.Value

                                Case Else

                                    Report.Parameters(ctlParams).Value = Params.Value
                            End Select

                            Exit For
                        End If

                    ElseIf Params.Name = Report.Parameters(ctlParams).Name Then
                        ' Single quotes are removed and the text is converted to DateTime
                        ' implicitly. Text that does not parse is reported, and that parameter
                        ' keeps its old value.
                        If Params.DataType = "DateTime" Then
                            Try
                                Dim UpdateDateTime As DateTime = Params.Value.Replace("'", "")
                                Report.Parameters(ctlParams).Value = UpdateDateTime
                            Catch exDate As InvalidCastException
                                MessageBox.Show("The value of parameter " & Params.Name & " is not a valid date.")
                            End Try
                        Else
                            Report.Parameters(ctlParams).Value = Params.Value
                        End If
                        Exit For

                    End If

                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only delegates to RemoveOldViewParameters; this method does not reload any data itself.
    ''' </summary>
    Public Sub RefreshFinishedReportData()
        RemoveOldViewParameters()
    End Sub

    ''' <summary>
    ''' Reloads the designer with a freshly read copy of the view's finished report and its preview
    ''' data. It does nothing while FinishedReportFormLoading is set.
    ''' </summary>
    Private Sub UpdateFRPreview()
        If Not FinishedReportFormLoading Then
            If ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.Changed Then
                ' Cancel leaves the designer and its data untouched.
                Dim Response As DialogResult = ShowSaveChangesPrompt()
                If Response = DialogResult.Cancel Then


                ElseIf Response = DialogResult.Yes Then

                    ' Without a file name nothing is written, so the designer is left as it is.
                    If GlobalVars.CQVFileName <> "" Then
                        ' A save happens only when there is a file name, and the extension decides
                        ' what is saved. For .VDM, RunInfo.View is saved; for .VDMV,
                        ' RunInfo.ReturnView is saved. After either save, that view's Version is
                        ' set to the running application version. Any other extension saves
                        ' nothing, but changes are still marked as saved and the report is still
                        ' reloaded.
                        GlobalVars.SaveFinishedReport = True

                        GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                        ' The backup is made before either save call runs.
                        VDMMain.CreateViewBackup(GlobalVars.CQVFileName)
                        If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                            GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion().ToString)
                        ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                            CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                            GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion().ToString)
                        End If

                        GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)

                    Else
                        Exit Sub
                    End If

                    ' Cleared after saving so the view no longer counts as changed, and the form
                    ' title is then refreshed from the file name.
                    GlobalVars.ViewChangesMade = False

                    VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)

                    ' Each document is activated so that ActiveDesignPanel points at it. Its state
                    ' is set to None before closing, so CloseReport sees it as unchanged.
                    For ctlDoc As Integer = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(ctlDoc).Control)
                        ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                        ReportDesigner1.ActiveDesignPanel.CloseReport()
                    Next
                    ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                    Dim CurrentInfo As ViewInfo = GlobalVars.RunInfo.ReturnView
                    ' The data-table choice in cmbDataTable is written into the view, and
                    ' RefreshDataPreview picks its Details, Summary or Multi branch from it.
                    CurrentInfo.FinishedReportDatatable = cmbDataTable.EditValue


                    ' The layout is read again from the view, so designer edits that were not
                    ' saved are not carried over. The report is filled with data before
                    ' OpenReport, so it opens already bound.
                    Dim Report As XtraReport = GlobalVars.RunInfo.ReadFR(CurrentInfo.FinishedReport)

                    RefreshDataPreview(CurrentInfo, Report)

                    ReportDesigner1.OpenReport(Report)

                ElseIf Response = DialogResult.No Then

                    ' Discarding takes the same close-and-reload path without saving.
                    ' ViewChangesMade and the form title are left as they were.
                    For ctlDoc As Integer = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(ctlDoc).Control)
                        ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                        ReportDesigner1.ActiveDesignPanel.CloseReport()
                    Next

                    ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()

                    Dim CurrentInfo As ViewInfo = GlobalVars.RunInfo.ReturnView
                    CurrentInfo.FinishedReportDatatable = cmbDataTable.EditValue

                    Dim Report As XtraReport = GlobalVars.RunInfo.ReadFR(CurrentInfo.FinishedReport)

                    RefreshDataPreview(CurrentInfo, Report)
                    ReportDesigner1.OpenReport(Report)

                End If

            Else
                ' An unchanged report is reloaded the same way, without any prompt.
                For ctlDoc As Integer = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                    ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(ctlDoc).Control)
                    ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                    ReportDesigner1.ActiveDesignPanel.CloseReport()
                Next
                ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                Dim CurrentInfo As ViewInfo = GlobalVars.RunInfo.ReturnView
                CurrentInfo.FinishedReportDatatable = cmbDataTable.EditValue

                Dim Report As XtraReport = GlobalVars.RunInfo.ReadFR(CurrentInfo.FinishedReport)

                RefreshDataPreview(CurrentInfo, Report)

                ReportDesigner1.OpenReport(Report)
            End If
        End If
    End Sub
End Class
