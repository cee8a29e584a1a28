' Charts and export on a result in the details grid of 003's main window, through its own handlers.
Public Class ExportChartTests
    Implements IDisposable

    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "vdm-export-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly main As VDMMain
    Private ReadOnly timer As New Windows.Forms.Timer() With {.Interval = 200}

    Public Sub New()
        Directory.CreateDirectory(home)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        GlobalVars.VDMSettings = New Settings()
        main = New VDMMain()
        Dim t As New DataTable("Results")
        t.Columns.Add("Customer")
        t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add("Acme", 12.5D)
        t.Rows.Add("Globex", 99D)
        t.Rows.Add("Initech", 7.25D)
        main.dvgReportResults.DataSource = t
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
        main.Dispose()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Directory.Delete(home, True)
    End Sub

    ' Runs the window's private handler as its button does; while it waits in a dialog, act closes that dialog.
    Private Sub Click(handler As String, dialog As Func(Of Form, Boolean), act As Action(Of Form))
        AddHandler timer.Tick, Sub()
                                   Dim f = Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso dialog(x))
                                   If f IsNot Nothing Then timer.Stop() : act(f)
                               End Sub
        timer.Start()
        GetType(VDMMain).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {Nothing, Nothing})
        timer.Stop()
    End Sub

    <Fact>
    Public Sub ABarSeriesAddedInTheChartDesignerShowsTheResultRowsAsPoints()
        Click("BtnChartDesigner_Click", Function(f) f.Text = "Chart Designer",
              Sub(f)
                  Dim bar = f.Controls.OfType(Of FlowLayoutPanel)().First()
                  Dim combos = bar.Controls.OfType(Of ComboBox)().ToList()
                  combos(0).SelectedItem = DevExpress.XtraCharts.ViewType.Bar
                  combos(2).SelectedItem = "Customer"
                  combos(3).SelectedItem = "Amount"
                  bar.Controls.OfType(Of Button)().First(Function(b) b.Text = "Add Series").PerformClick()
                  f.Close()
              End Sub)

        Dim series = main.ChartControl1.Series.Single()
        Assert.Equal(DevExpress.XtraCharts.ViewType.Bar, series.View.ViewType)
        Assert.Equal({"Acme: 12.5", "Globex: 99", "Initech: 7.25"}, series.Points.Select(Function(p) p.ToString()).ToArray())
        Assert.Equal({"Amount"}, main.cmbSeries.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray())
    End Sub

    ' A chart type and a sub chart type picked from the chart properties' lists, as the property grid sets them, are kept.
    <Fact>
    Public Sub AChartTypeAndSubChartTypePickedFromTheirListsAreKept()
        Dim chart As New ReportProperties.ChartProperties()
        For Each pick In {({"ChartType", "Column"}), ({"SubChartType", "Stacked"})}
            Dim p = ComponentModel.TypeDescriptor.GetProperties(chart)(pick(0))
            p.SetValue(chart, p.Converter.ConvertFromString(pick(1)))
            Assert.Equal(Of Object)(pick(1), p.GetValue(chart))
        Next
    End Sub

    ' A note typed on the Notes page marks the view changed, as other edits of the view do, so the window's title shows it and leaving asks to save.
    <Fact>
    Public Sub TypingANoteMarksTheViewChanged()
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.ViewChangesMade = False
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.TxtNotes, {New KeyPressEventArgs("R"c)})
        Assert.True(GlobalVars.ViewChangesMade)
        GlobalVars.ViewChangesMade = False
    End Sub

    ' Runs an export item's handler; its save dialog takes the file name as a user types it and presses Save.
    Private Sub ExportTo(handler As String, file As String)
        Click(handler, Function(f) f.GetType().Name = "DialogForm",
              Sub(f)
                  Dim dialog = main.SaveFileDialog1
                  Dim field = Function(name As String) GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)
                  CType(field("fileNameComboBox"), Control).Text = file
                  CType(field("openSaveButton"), Button).PerformClick()
              End Sub)
    End Sub

    <Fact>
    Public Sub ExportDetailsToPdfWritesAPdfOfTheGridRows()
        Dim file = Path.Combine(home, "details.pdf")
        ExportTo("BtnExportDetailsPDF_ItemClick", file)

        Dim pdf = IO.File.ReadAllText(file, Text.Encoding.GetEncoding(28591))
        Assert.StartsWith("%PDF-", pdf)
        Assert.Equal("Customer  Amount" & vbLf & "Acme  12.5" & vbLf & "Globex  99" & vbLf & "Initech  7.25", DevExpress.XtraPrinting.PdfWriter.ReadPages(pdf).Single())
    End Sub


    ' Export Pivot XLSX writes a workbook of the totals the pivot shows, a customer a row.
    <Fact>
    Public Sub ExportPivotToXlsxWritesAWorkbookOfItsTotals()
        Dim file = Path.Combine(home, "pivot.xlsx")
        main.pvtDetails.DataSource = main.dvgReportResults.DataSource
        main.pvtDetails.RetrieveFields()
        main.pvtDetails.Fields("Customer").Area = DevExpress.XtraPivotGrid.PivotArea.RowArea
        main.pvtDetails.Fields("Amount").Area = DevExpress.XtraPivotGrid.PivotArea.DataArea
        main.pvtDetails.RefreshData()
        ExportTo("BtnExportPivotXLSX_ItemClick", file)

        Using zip = IO.Compression.ZipFile.OpenRead(file)
            Dim cells = Xml.Linq.XDocument.Load(zip.GetEntry("xl/worksheets/sheet1.xml").Open()).Descendants().Where(Function(x) x.Name.LocalName = "t").Select(Function(x) x.Value)
            Assert.Equal({"Customer", "Grand Total", "Acme", "12.5", "Globex", "99", "Initech", "7.25", "Grand Total", "118.75"}, cells)
        End Using
    End Sub

    ' Export Details XLSX and Export Summary XLSX name their sheet as their options give it.
    <Fact>
    Public Sub ExportDetailsToXlsxNamesItsSheetDetails()
        Assert.Equal("Details", XlsxSheetOf("BtnExportDetailsXLSX_ItemClick"))
    End Sub

    <Fact>
    Public Sub ExportSummaryToXlsxNamesItsSheetSummary()
        main.dvgSummary.DataSource = Totals()
        Assert.Equal("Summary", XlsxSheetOf("BtnExportSummaryXLSX_ItemClick"))
    End Sub

    Private Function XlsxSheetOf(handler As String) As String
        Dim file = Path.Combine(home, "sheet.xlsx")
        GlobalVars.RunInfo = New CurrentInfo()
        ExportTo(handler, file)
        Using zip = IO.Compression.ZipFile.OpenRead(file)
            Return Xml.Linq.XDocument.Load(zip.GetEntry("xl/workbook.xml").Open()).Descendants().Single(Function(x) x.Name.LocalName = "sheet").Attribute("name").Value
        End Using
    End Function

    ' A scheduled job's combined export (ExportCombined) puts Details and Summary in one workbook, a sheet each with its own captions and rows.
    <Fact>
    Public Sub CombinedExportOfDetailsAndSummaryWritesASheetForEach()
        Dim shown = ViewRunTests.DefaultMain()
        ' The shared window's grids are cleared as a new search clears them (an earlier test's columns stay otherwise).
        GetType(VDMMain).GetMethod("ClearDvgs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(shown, Nothing)
        shown.dvgReportResults.DataSource = main.dvgReportResults.DataSource
        shown.dvgSummary.DataSource = Totals()
        Dim job As New SchedulerExecution With {.JobName = "Combined"}
        job.CombinedExport = New ASCombined With {.Enabled = True, .Details = True, .Summary = True, .Order = New List(Of String) From {"Details", "Summary"}, .FileName = "combined", .ExportLocation = home}
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.RunInfo = New CurrentInfo() With {.SchedulerJob = New ASQueueJob With {.Job = job}}

        GetType(SchedulerExecution).GetMethod("ExportCombined", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(job, Nothing)

        AssertDetailsAndSummarySheets(Path.Combine(home, "combined.xlsx"))
    End Sub

    ' A summary field's Avg (VDMMain's totals list) averages the filled cells of its column; a blank cell is not counted.
    <Fact>
    Public Sub AnAverageOverAColumnWithABlankCellDividesByTheFilledCells()
        Dim shown = ViewRunTests.DefaultMain()
        GetType(VDMMain).GetMethod("ClearDvgs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(shown, Nothing)
        Dim t As New DataTable("Results")
        t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add(10D) : t.Rows.Add(20D) : t.Rows.Add(DBNull.Value)
        shown.dvgReportResults.DataSource = t
        VDMTotals.dtSumDetail = New DataTable
        GlobalVars.FormatAsCurrency = False

        ProcessVDMTotals("AVG", "Amount", "Search")

        Assert.Equal("15", VDMTotals.dtSumDetail.Rows.Cast(Of DataRow)().Single(Function(r) r(1).ToString() = "AVG")(2).ToString())
    End Sub

    ' The summary totals both combined-export tests put in the Summary grid.
    Private Shared Function Totals() As DataTable
        Dim table As New DataTable("Totals")
        table.Columns.Add("Customer")
        table.Columns.Add("Orders", GetType(Integer))
        table.Rows.Add("Acme", 3)
        Return table
    End Function

    ' The workbook has a Details sheet of the result rows and a Summary sheet of the totals, each with its captions.
    Private Shared Sub AssertDetailsAndSummarySheets(file As String)
        Using zip = IO.Compression.ZipFile.OpenRead(file)
            Dim texts = Function(part As String) Xml.Linq.XDocument.Load(zip.GetEntry(part).Open()).Descendants().Where(Function(x) x.Name.LocalName = "t" OrElse x.Name.LocalName = "v" OrElse x.Name.LocalName = "sheet").Select(Function(x) If(x.Attribute("name")?.Value, x.Value)).ToArray()
            Assert.Equal({"Details", "Summary"}, texts("xl/workbook.xml"))
            Assert.Equal({"Customer", "Amount", "Acme", "12.5", "Globex", "99", "Initech", "7.25"}, texts("xl/worksheets/sheet1.xml"))
            Assert.Equal({"Customer", "Orders", "Acme", "3"}, texts("xl/worksheets/sheet2.xml"))
        End Using
    End Sub

    ' Export Together on the Service page: its save dialog takes the file, its pick dialog Details and Summary, and the workbook has a sheet for each.
    <Fact>
    Public Sub ExportTogetherWritesASheetForEachPickedPart()
        Dim file = Path.Combine(home, "together.xlsx")
        main.dvgSummary.DataSource = Totals()
        GlobalVars.RunInfo = New CurrentInfo()
        ' After the save dialog, the pick dialog: Summary is ticked beside Details, which comes ticked, and Finish clicked.
        Using picking As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler picking.Tick, Sub()
                                         Dim pick = Windows.Forms.Application.OpenForms.OfType(Of CombinedExportForm)().FirstOrDefault(Function(x) x.Visible)
                                         If pick Is Nothing Then Return
                                         picking.Stop()
                                         pick.LstControls.SetItemChecked(1, True)
                                         pick.BtnFinish.PerformClick()
                                     End Sub
            ExportTo("BtnExportTogether_ItemClick", file)
        End Using

        AssertDetailsAndSummarySheets(file)
    End Sub

    ' Create Local List on the Details grid with no focused column ends in its error message; the list file it opened is closed again.
    <Fact>
    Public Sub ACreateLocalListThatFailsClosesItsFile()
        Dim file = Path.Combine(home, "list.txt")
        GlobalVars.RunInfo = New CurrentInfo()
        GetType(VDMMain).GetField("SelectedGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(main, "Details")
        CType(main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).FocusedColumn = Nothing
        Dim message As String = Nothing
        ' After the save dialog, the error message box is read and closed.
        Using closing As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler closing.Tick, Sub()
                                         Dim box = Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "MessageBoxForm")
                                         If box Is Nothing Then Return
                                         closing.Stop()
                                         message = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                         box.Close()
                                     End Sub
            ' The handler's save dialog is its own, so its fields are reached through the dialog form's owner.
            Click("CreateLocalListToolStripMenuItem_Click", Function(f) f.GetType().Name = "DialogForm",
                  Sub(f)
                      Dim dialog = GetType(CommonDialog).GetNestedType("DialogForm", Reflection.BindingFlags.NonPublic).GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                      Dim field = Function(name As String) GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)
                      CType(field("fileNameComboBox"), Control).Text = file
                      CType(field("openSaveButton"), Button).PerformClick()
                  End Sub)
        End Using

        Assert.Equal("Error creating list.", message)
        Using New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

End Class
