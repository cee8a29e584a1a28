' Charts (job 14) and export (job 15) on a result in the details grid of 003's main window, through its own handlers.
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

    <Fact>
    Public Sub ExportDetailsToPdfWritesAPdfOfTheGridRows()
        Dim file = Path.Combine(home, "details.pdf")
        ' The save dialog takes the file name as a user types it and presses Save.
        Click("BtnExportDetailsPDF_ItemClick", Function(f) f.GetType().Name = "DialogForm",
              Sub(f)
                  Dim dialog = main.SaveFileDialog1
                  Dim field = Function(name As String) GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)
                  CType(field("fileNameComboBox"), Control).Text = file
                  CType(field("openSaveButton"), Button).PerformClick()
              End Sub)

        Dim pdf = IO.File.ReadAllText(file, Text.Encoding.GetEncoding(28591))
        Assert.StartsWith("%PDF-", pdf)
        Assert.Equal("Customer  Amount" & vbLf & "Acme  12.5" & vbLf & "Globex  99" & vbLf & "Initech  7.25", DevExpress.XtraPrinting.PdfWriter.ReadPages(pdf).Single())
    End Sub

End Class
