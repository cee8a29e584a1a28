' Keeps a view's subreport list and subreport links in step with the XRSubreport controls a user
' adds, renames and removes in the report designer, and fills a finished report with data and
' parameter values. The three designer handlers read and change the view returned by
' VDMWeb.ViewStore.ReturnView() and do nothing while the shared loading flag is True. RefreshData
' calls InitializeParameters and builds a fresh DataSet from copies of the tables chosen by the
' view's settings. It passes that DataSet to UpdateReportDatasources and then always calls
' RefreshParameters to copy the view's parameter values into the report. Option Compare Text makes
' every string comparison here case-insensitive, including the Select Case on the datatable
' setting.
Option Compare Text

Imports System.Runtime.InteropServices
Imports DevExpress.ExpressApp.Win.SystemModule
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraGrid
Imports System.IO
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Filtering.Templates
Imports System.ComponentModel.Design

Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Globals"
    ''' <summary>
    ''' While True, each designer handler in this class returns without touching the view or the
    ''' designer container.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Replaced by a new DataSet named VDMOutPut on each RefreshData call; if that call fails part
    ''' way, it holds only the tables added before the error.
    ''' </summary>
    Private ds As DataSet

#End Region

#Region "FinishedReport"

    ''' <summary>
    ''' For a removed XRSubreport, drops the link whose SubReport matches the control's name, then
    ''' the FRSubReport entry named by that link's Report, then the XtraReport component of that
    ''' name from the designer container, and last the control itself.
    ''' </summary>
    Private Sub SubReportRemoved_Designer(sender As Object, e As ComponentEventArgs)


        If loading = False Then
            Dim View As ViewInfo = VDMWeb.ViewStore.ReturnView()
            Dim SR As DevExpress.XtraReports.UI.XRSubreport = TryCast(e.Component, DevExpress.XtraReports.UI.XRSubreport)
            If SR Is Nothing Then Exit Sub
            Dim ReportName As String = ""
            For x = 0 To View.SubReportLinks.Count - 1
                If SR.Name = View.SubReportLinks(x).SubReport Then
                    ReportName = View.SubReportLinks(x).Report
                    ' Exit For right after RemoveAt is needed because the loop bound was fixed
                    ' before the removal, so going on would index past the end of the shortened
                    ' list.
                    View.SubReportLinks.RemoveAt(x)
                    Exit For
                End If
            Next
            For x = 0 To View.SubReports.Count - 1
                If ReportName = View.SubReports(x).Name Then
                    View.SubReports.RemoveAt(x)
                    Exit For
                End If
            Next
            Dim FRDesigner As DevExpress.XtraReports.UserDesigner.XRDesignPanel
            ' sender must be the XRDesignPanel or DirectCast throws InvalidCastException, and the
            ' panel must provide an IDesignerHost service for the container lookups below.
            FRDesigner = DirectCast(sender, DevExpress.XtraReports.UserDesigner.XRDesignPanel)
            Dim it As System.ComponentModel.Design.IDesignerHost
            it = TryCast(FRDesigner.GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)
            ' Only the first XtraReport with a matching name is removed, and Exit For keeps the
            ' precomputed bound from running past the shrunken Components collection.
            For i As Integer = 0 To it.Container.Components.Count - 1
                Dim subr As DevExpress.XtraReports.UI.XtraReport = TryCast(it.Container.Components(i), DevExpress.XtraReports.UI.XtraReport)
                If Not subr Is Nothing Then
                    If subr.Name = ReportName Then
                        it.Container.Remove(it.Container.Components(i))
                        Exit For
                    End If
                End If
            Next
            it.Container.Remove(SR)
        End If
    End Sub

    ''' <summary>
    ''' Handles renames: when a string property of an XRSubreport changes to a value equal to the
    ''' control's current name, the first link still holding the old value is repointed. For
    ''' example, renaming xrSubreport1 to xrTotals sets that link's SubReport to xrTotals, while its
    ''' Report and the FRSubReport entry keep their names.
    ''' </summary>
    Private Sub SubReportPropertyChanged_Designer(sender As Object, e As ComponentChangedEventArgs)
        If loading = False Then
            Dim View As ViewInfo = VDMWeb.ViewStore.ReturnView()
            Dim SR As DevExpress.XtraReports.UI.XRSubreport = TryCast(e.Component, DevExpress.XtraReports.UI.XRSubreport)
            If SR Is Nothing Then Exit Sub
            If TypeOf e.NewValue Is String Then
                If e.NewValue = SR.Name Then
                    For x = 0 To View.SubReportLinks.Count - 1
                        If View.SubReportLinks(x).SubReport = e.OldValue Then
                            View.SubReportLinks(x).SubReport = CType(e.NewValue, System.String)
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For an added XRSubreport, creates an empty XtraReport as its source and registers it in the
    ''' view. For an added XRTable, strips table qualifiers from its cell bindings. Any other
    ''' component is left alone.
    ''' </summary>
    Private Sub SubReportDropped_Designer(sender As Object, e As ComponentEventArgs)
        If loading = False Then
            Dim View As ViewInfo = VDMWeb.ViewStore.ReturnView()
            Dim SR As DevExpress.XtraReports.UI.XRSubreport = TryCast(e.Component, DevExpress.XtraReports.UI.XRSubreport)
            If SR IsNot Nothing Then
                Dim FRDesigner As DevExpress.XtraReports.UserDesigner.XRDesignPanel
                FRDesigner = DirectCast(sender, DevExpress.XtraReports.UserDesigner.XRDesignPanel)
                Dim it As System.ComponentModel.Design.IDesignerHost
                it = TryCast(FRDesigner.GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)
                Dim trans As Boolean = False
                ' When the host's current transaction is described as Parent, the drop is
                ' rejected: the control is taken out of the container again and a message is
                ' shown.
                If it.TransactionDescription = "Parent" Then
                    trans = True
                End If
                If trans = False Then
                    Dim subreportInstance As New DevExpress.XtraReports.UI.XtraReport
                    ' Example: a ViewName of Sales Q1.vdm and a control xrSubreport1 give Sales
                    ' Q1-xrSubreport1; the regex then drops every run of characters other than
                    ' letters, digits, underscore and period, so the space and the dash go and the
                    ' name becomes SalesQ1xrSubreport1.
                    subreportInstance.Name = System.IO.Path.GetFileNameWithoutExtension(View.ViewName) & "-" & SR.Name

                    With subreportInstance
                        .Name = Regex.Replace(.Name, "[^a-zA-Z0-9_.]+", "").Replace("-", "") : .DisplayName = .Name
                        .Name = .Name

                    End With
                    SR.ReportSource = subreportInstance
                    ' The FRSubReport entry and the link both use the cleaned name, which is what
                    ' SubReportRemoved_Designer later matches against.
                    View.SubReports.Add(New FRSubReport With {.Name = subreportInstance.Name})
                    Dim slink As New SubReportLink With {.Report = subreportInstance.Name, .SubReport = SR.Name}
                    View.SubReportLinks.Add(slink)
                    ' The new report's layout is written as XML to a scratch file under
                    ' AppData\Reports named from ViewIdentifier; the stream must be closed before
                    ' the file is read back and deleted below.
                    Fileviews = New System.IO.FileStream(SesApp.AppData & "\Reports\ViewFR-" & ViewIdentifier & "-0.txt", FileMode.Append)
                    subreportInstance.SaveLayoutToXml(Fileviews)
                    Fileviews.Close()

                    ' The layout goes onto the first FRSubReport whose name matches, stored as an
                    ' ArrayList with one item per text line of the file.
                    For i = 0 To View.SubReports.Count - 1
                        If View.SubReports(i).Name = subreportInstance.Name Then
                            Dim sourceFiles() As String = System.IO.File.ReadAllLines(SesApp.AppData & "\Reports\ViewFR-" & ViewIdentifier & "-0.txt")
                            Dim ReportArrayList As New ArrayList
                            For Each F In sourceFiles
                                ReportArrayList.Add(F)
                            Next
                            View.SubReports(i).Report = ReportArrayList
                            Exit For
                        End If
                    Next
                    ' After Kill removes the scratch file, the layout exists only in the view's
                    ' FRSubReport entry.
                    Kill(SesApp.AppData & "\Reports\ViewFR-" & ViewIdentifier & "-0.txt")
                Else
                    System.ComponentModel.Design.IDesignerHostExtentions.RemoveFromContainer(it, SR)
                    Dim dummy As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Subreports cannot be dropped on Parent reports.")
                End If

            Else
                ' A dropped table has each cell's expression bindings rewritten in place.
                Dim TableR As DevExpress.XtraReports.UI.XRTable = TryCast(e.Component, DevExpress.XtraReports.UI.XRTable)
                If Not TableR Is Nothing Then
                    For Each row As DevExpress.XtraReports.UI.XRTableRow In TableR.Rows
                        For Each cell As DevExpress.XtraReports.UI.XRTableCell In row.Cells
                            For Each bind As DevExpress.XtraReports.UI.ExpressionBinding In cell.ExpressionBindings
                                ' Every "[Table]." qualifier in front of a field is removed,
                                ' so "[Detail].[Amount]" becomes "[Amount]" and other text in the
                                ' expression is kept; an expression with one bracket part is left
                                ' as it is.
                                Dim split() As String = bind.Expression.Split("[")
                                ' Splitting on [ yields one more part than there are brackets, so
                                ' [Amount] gives 2 parts and is skipped, while [Detail].[Amount]
                                ' gives 3.
                                If split.Count > 2 Then
                                    bind.Expression = Regex.Replace(bind.Expression, "\[[^\[\]]*\]\.(?=\[)", "")
                                End If
                            Next
                        Next
                    Next
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reads Version late-bound from an Object and returns True when it is below 9.1.0.0. A string
    ''' with fewer than two parts makes the Version constructor throw. A value of 9.1 also returns
    ''' True, because its missing build and revision compare as -1.
    ''' </summary>
    Private Function CheckFRVersion(ByVal CurrentReport As Object) As Boolean
        Dim v As New Version(CurrentReport.Version.ToString)
        Dim v2 As New Version(9, 1, 0, 0)

        If v < v2 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Refresh and update the datasource 
    ''' </summary> 
    Public Sub RefreshData(ByVal CurrentReport As ViewInfo, ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        ' Any exception while loading data is shown in a message box; RefreshParameters sits after
        ' the Try, so parameters are still set when the data failed.
        Try
            InitializeParameters(CurrentReport, Report)

            ds = New DataSet With {.DataSetName = "VDMOutPut"}
            ' A FinishedReportDatatable value other than Detail, KPI or Both leaves ds empty and
            ' skips UpdateReportDatasources.
            Select Case CurrentReport.FinishedReportDatatable
                Case "Detail"
                    ' Copy gives a table not owned by another DataSet, which Tables.Add requires;
                    ' the report sees a snapshot and won't reflect later changes until RefreshData
                    ' runs again.
                    Dim dt As DataTable = BindingStore.BindingTableFiltered.Copy
                    dt.TableName = "Detail"
                    ' A view that isn't VoV, or one set to UnionAll, gets the single copied table.
                    ' A Query Join VoV gets it only when ReportTables has entries, and otherwise
                    ' gets a copy of every DataTableStore table under its own name. Any other VoV
                    ' option gets the single table.
                    If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                        ds.Tables.Add(dt)
                    Else
                        If CurrentReport.VoVOption = "Query Join" Then
                            If CurrentReport.ReportTables.Count > 0 Then
                                ds.Tables.Add(dt)
                            Else
                                For x = 0 To DataTableStore.Tables.Count - 1
                                    ds.Tables.Add(DataTableStore.Tables(x).Copy)
                                Next
                            End If
                        Else
                            ds.Tables.Add(dt)
                        End If

                    End If
                    UpdateReportDatasources(ds, "Detail", Report, CurrentReport)
                ' Same table choice as the Detail case, applied to a copy of BindingTableKPI named
                ' KPI.
                Case "KPI"
                    Dim dt As DataTable = BindingTableKPI.Copy
                    dt.TableName = "KPI"
                    If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Then
                        ds.Tables.Add(dt)
                    Else
                        If CurrentReport.VoVOption = "Query Join" Then
                            If CurrentReport.ReportTables.Count > 0 Then
                                ds.Tables.Add(dt)
                            Else
                                For x = 0 To DataTableStore.Tables.Count - 1
                                    ds.Tables.Add(DataTableStore.Tables(x).Copy)
                                Next
                            End If
                        Else
                            ds.Tables.Add(dt)
                        End If
                    End If
                    UpdateReportDatasources(ds, "KPI", Report, CurrentReport)
                Case "Both"
                    Dim dt As DataTable = BindingStore.BindingTableFiltered.Copy
                    dt.TableName = "Detail"
                    Dim KPIdt As DataTable = BindingTableKPI.Copy
                    KPIdt.TableName = "KPI"
                    ' Unlike the single-table cases, Query Join here goes with plain and UnionAll
                    ' views, so ReportTables is checked only for other VoV options.
                    If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Or CurrentReport.VoVOption = "Query Join" Then
                        ' With MultiQuery set, copies of every MultiQueryDS table are added
                        ' instead of the Detail and KPI tables.
                        If ViewStore.MultiQuery = True Then
                            For x = 0 To ViewStore.MultiQueryDS.Tables.Count - 1
                                ds.Tables.Add(ViewStore.MultiQueryDS.Tables(x).Copy)
                            Next
                        Else
                            ds.Tables.Add(dt)
                            ds.Tables.Add(KPIdt)
                        End If
                    Else
                        If CurrentReport.ReportTables.Count > 0 Then
                            ds.Tables.Add(dt)
                            ds.Tables.Add(KPIdt)
                        Else
                            For x = 0 To DataTableStore.Tables.Count - 1
                                ds.Tables.Add(DataTableStore.Tables(x).Copy)
                            Next
                        End If
                    End If
                    ' Transposed tables are added only in the Both case. In the VoV branch they
                    ' need ReportTables entries, so when DataTableStore tables were used instead,
                    ' neither DetailTransposed nor KPITransposed is added.
                    If CurrentReport.TransposeDetail = True Then
                        Dim tdt As DataTable = BindingStore.BindingTableFilteredTransposed.Copy
                        tdt.TableName = "DetailTransposed"
                        If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Or CurrentReport.VoVOption = "Query Join" Then
                            ds.Tables.Add(tdt)
                        Else
                            If CurrentReport.ReportTables.Count > 0 Then
                                ds.Tables.Add(tdt)
                            End If
                        End If
                    End If
                    If CurrentReport.TransposeSummary = True Then
                        Dim tdt As DataTable = BindingStore.BindingTableSummaryTransposed.Copy
                        tdt.TableName = "KPITransposed"
                        If Not CurrentReport.IsVoV Or CurrentReport.VoVSettings.UnionAll Or CurrentReport.VoVOption = "Query Join" Then
                            ds.Tables.Add(tdt)
                        Else
                            If CurrentReport.ReportTables.Count > 0 Then
                                ds.Tables.Add(tdt)
                            End If
                        End If
                    End If
                    UpdateReportDatasources(ds, "Both", Report, CurrentReport)
            End Select
        Catch ex As Exception
            MessageBox.Show("The report data could not be loaded: " & ex.Message)
        End Try
        RefreshParameters(CurrentReport, Report)

    End Sub

    ''' <summary>
    ''' Copies each view parameter's value onto the report parameter it matches, using one of two
    ''' naming rules chosen by the report parameter's Description; the first match ends the search,
    ''' so later view parameters with the same matching name are ignored.
    ''' </summary>
    Private Sub RefreshParameters(ByVal CurrentReport As ViewInfo, ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        ' Each parameter has its own Try, so a value that fails to convert stops only the one
        ' being set, and the error is shown.
        For j = 0 To Report.Parameters.Count - 1
            Try
                For i = 0 To CurrentReport.Parameters.Count - 1
                    Dim p As ViewParameter = CurrentReport.Parameters(i)
                    ' This calls VDMMain's CheckFRVersion, not the one in this class. When it
                    ' returns True, a report parameter with an empty Description is marked
                    ' Shortcut for good, before any name is compared.
                    If (Report.Parameters(j).Description = "" And My.Forms.VDMMain.CheckFRVersion()) Then Report.Parameters(j).Description = "Shortcut"
                    If Report.Parameters(j).Description = "Shortcut" Then
                        ' Shortcut example: view parameter Region-Code_ObjectValue trims to
                        ' Region_Code and report parameter ObjectValue_Region_Code trims to
                        ' Region_Code, so they match, regardless of letter case.
                        Dim S1 As String = p.Name.Replace("_ObjectValue", "")
                        S1 = S1.Replace("-", "_")
                        If S1 = Report.Parameters(j).Name.Replace("ObjectValue_", "") Then


                            ' String, Char and DateTime values have the view parameter's
                            ' ObjectIdentifier removed when one is set; every other type is
                            ' assigned unchanged.
                            Select Case p.DataType
                                Case "System.String"
                                    If Not p.ObjectIdentifier = "" Then
                                        Report.Parameters(j).Value = p.Value.Replace(p.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(j).Value = p.Value
                                    End If
                                Case "System.Char"
                                    If Not p.ObjectIdentifier = "" Then
                                        Report.Parameters(j).Value = p.Value.Replace(p.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(j).Value = p.Value
                                    End If
                                Case "System.DateTime"
                                    If Not p.ObjectIdentifier = "" Then
                                        Report.Parameters(j).Value = p.Value.Replace(p.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(j).Value = p.Value
                                    End If
                                Case "System.Int64"
                                    Report.Parameters(j).Value = p.Value
                                Case "System.Double"

                                    Report.Parameters(j).Value = p.Value
                                Case Else
                                    Report.Parameters(j).Value = p.Value
                            End Select
                            Exit For
                        End If
                    Else
                        ' Without Shortcut, the two names must be equal apart from letter case.
                        If p.Name = Report.Parameters(j).Name Then
                            If p.DataType = "System.DateTime" Then
                                ' The literal -ObjectValue- is removed before CDate, which parses
                                ' by the current culture; a value it can't read throws
                                ' InvalidCastException, caught by this parameter's Try.
                                Dim dt As Date = CDate(p.Value.Replace("-ObjectValue-", ""))
                                Report.Parameters(j).Value = dt
                            Else
                                Report.Parameters(j).Value = p.Value
                            End If
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("Parameter " & Report.Parameters(j).Name & " could not be set: " & ex.Message)
            End Try
        Next
    End Sub

#End Region

End Class
End Namespace
