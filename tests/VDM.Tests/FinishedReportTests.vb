' A finished report kept in the view file's finished-report section, shown in the finished-report viewer with the view's rows.
Public Class FinishedReportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a new GUID; it serves
    ''' as XDG_CONFIG_HOME and as the home of the view file, and Dispose deletes it with everything
    ''' written inside.
    ''' </summary>
    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "vdm-fr-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' These four field initializers run before the constructor body, so they capture the shared
    ''' globals before any test changes them, and Dispose puts them back; GlobalVars.RunInfo and
    ''' GlobalVars.AppConnections must already be non-null when the class is created, or these reads
    ''' throw.
    ''' </summary>
    Private ReadOnly savedView As ViewInfo = GlobalVars.RunInfo.View
    Private ReadOnly savedFile As String = GlobalVars.CQVFileName
    Private ReadOnly savedRows As DataTable = GlobalVars.AppConnections.BindingTableFiltered
    Private ReadOnly savedSummary As DataTable = GlobalVars.dtSummaryFiltered

    Public Sub New()
        ' The variable is set before Settings is created, so a Settings built here is made while
        ' XDG_CONFIG_HOME points at this test's temp folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Directory.CreateDirectory(home)
        GlobalVars.VDMSettings = New Settings()
        ' Creates the folder Settings.AppData names, so code that writes there during a test finds
        ' it present.
        Directory.CreateDirectory(GlobalVars.VDMSettings.AppData)
    End Sub

    ''' <summary>
    ''' Restores the globals saved at construction whatever the test set, then clears the variable
    ''' and removes the folder, so the next test class starts from the earlier state.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.RunInfo.View = savedView
        GlobalVars.CQVFileName = savedFile
        GlobalVars.AppConnections.BindingTableFiltered = savedRows
        GlobalVars.dtSummaryFiltered = savedSummary
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        ' The recursive delete also removes Orders.vdm and anything written into the AppData
        ' folder.
        Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub AFinishedReportKeptInTheViewShowsTheViewsRowsInTheViewer()
        Dim rows As New DataTable("Results")
        rows.Columns.Add("Customer")
        rows.Columns.Add("Amount", GetType(Decimal))
        rows.Rows.Add("Alder Co", 120.5D) : rows.Rows.Add("Birch Ltd", 75D) : rows.Rows.Add("Cedar plc", 310.25D)
        ' The viewer's grid is expected to hold exactly these three rows, so the filtered binding
        ' table is where the viewer takes its rows from.
        GlobalVars.AppConnections.BindingTableFiltered = rows
        ' The view file lives inside the temp folder, so Dispose removes it.
        GlobalVars.CQVFileName = Path.Combine(home, "Orders.vdm")
        GlobalVars.RunInfo.View = New ViewInfo()
        ' As the designer's Save keeps it: the report's layout between the view file's finished-report markers, then read back.
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DisplayName = "Orders", .DataMember = "Details"}
            Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            Dim label As New DevExpress.XtraReports.UI.XRLabel() With {.Name = "lblCustomer"}
            label.ExpressionBindings.Add(New DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Customer]"))
            detail.Controls.Add(label)
            report.Bands.Add(detail)
            ' WriteAllText creates or overwrites the file with the start marker and a line break,
            ' so the layout XML begins on a line of its own.
            IO.File.WriteAllText(GlobalVars.CQVFileName, "!!StartFinishedReport!!" & vbCrLf)
            ' Append mode keeps the marker already written; the Using closes the stream before
            ' AppendAllText opens the same file again for the end marker.
            Using stream As New FileStream(GlobalVars.CQVFileName, FileMode.Append)
                report.SaveLayoutToXml(stream)
            End Using
            IO.File.AppendAllText(GlobalVars.CQVFileName, vbCrLf & "!!EndFinishedReport!!" & vbCrLf)
        End Using
        ' Runs only after the Using block, when the file holds the start marker, the whole layout
        ' and the end marker.
        CustomView.UpdateFinishedReportArray(GlobalVars.RunInfo.View)

        Using viewer As New FinishedReportingViewer()
            ' The checks read what the viewer has set up by the time Show returns.
            viewer.Show()
            ' Single requires exactly one DataGridView among the document viewer's direct child
            ' controls, and its DataSource must be a DataTable.
            Dim shown = DirectCast(viewer.DocumentViewer1.Controls.OfType(Of DataGridView)().Single().DataSource, DataTable)
            Assert.Equal({"Alder Co", "Birch Ltd", "Cedar plc"}, shown.Rows.Cast(Of DataRow)().Select(Function(r) r("Customer").ToString()).ToArray())
            ' AllControls searches the bands' nested controls, so the one label written into the
            ' layout, lblCustomer, must come back by name.
            Assert.Equal({"lblCustomer"}, DirectCast(viewer.DocumentViewer1.DocumentSource, DevExpress.XtraReports.UI.XtraReport).AllControls(Of DevExpress.XtraReports.UI.XRLabel)().Select(Function(c) c.Name).ToArray())
        End Using
    End Sub

    ' A Crystal report's "not isnull({Orders.ShippedDate})", as 002 hands it over, stays whole in the imported view's SQL.
    <Fact>
    Public Sub ACrystalNotIsNullFilterStaysWholeInTheImportedQuery()
        Dim main = ViewRunTests.DefaultMain()
        ' Reading Handle creates the window handle; the value itself is discarded.
        Dim unused = main.Handle
        GlobalVars.RunInfo.View = New ViewInfo()
        ' The query has no WHERE of its own, and the filter uses the bare alias Orders with a "not
        ' ... IS NULL" test.
        Dim import = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CrystalImportResult)(
            "{""SqlQueryString"":""SELECT [Orders].[OrderID] AS [OrderID] FROM [dbo].[Orders] AS [Orders]"",""AdvancedFiltering"":""Orders.Region = 'North' and not Orders.ShippedDate IS NULL""," &
            """Tables"":[{""TableAlias"":""Orders"",""TableName"":""dbo.Orders"",""TablePrefix"":""dbo"",""QualifiedName"":""Sales.dbo.Orders""}]}")

        ' ApplyCrystalImportResult is not public, so it is reached through reflection with the
        ' import result and False as its two arguments.
        GetType(VDMMain).GetMethod("ApplyCrystalImportResult", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {import, False})
        main.chkUseAdvancedQuery.Checked = False

        ' Traced through the expected text: "Orders.Region" becomes "[Orders].Region" and "not
        ' Orders.ShippedDate IS NULL" becomes "not [Orders].ShippedDate IS NULL", the "not" kept
        ' in front, all under one WHERE at the very end of the query.
        Assert.EndsWith("WHERE [Orders].Region = 'North' and not [Orders].ShippedDate IS NULL", GlobalVars.RunInfo.View.AdvancedDetails)
    End Sub

    ' A Crystal query whose select list holds a subquery with its own WHERE gets the report's filter as its own WHERE.
    <Fact>
    Public Sub ACrystalFilterGetsItsOwnWhereBesideASubqueryInTheSelectList()
        Dim main = ViewRunTests.DefaultMain()
        Dim unused = main.Handle
        GlobalVars.RunInfo.View = New ViewInfo()
        ' The subquery in the select list carries its own WHERE inside parentheses, while the
        ' outer query has none.
        Dim import = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CrystalImportResult)(
            "{""SqlQueryString"":""SELECT [Orders].[OrderID] AS [OrderID], (SELECT COUNT(*) FROM [dbo].[Lines] AS [Lines] WHERE [Lines].[OrderID] = [Orders].[OrderID]) AS [LineCount] FROM [dbo].[Orders] AS [Orders]"",""AdvancedFiltering"":""Orders.Region = 'North'""," &
            """Tables"":[{""TableAlias"":""Orders"",""TableName"":""dbo.Orders"",""TablePrefix"":""dbo"",""QualifiedName"":""Sales.dbo.Orders""}]}")

        GetType(VDMMain).GetMethod("ApplyCrystalImportResult", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {import, False})
        main.chkUseAdvancedQuery.Checked = False

        ' The string must end with a new WHERE holding the report's filter; had the filter been
        ' joined to the subquery's WHERE, the text would end with the outer FROM clause instead.
        Assert.EndsWith("WHERE [Orders].Region = 'North'", GlobalVars.RunInfo.View.AdvancedDetails)
    End Sub

    ' Yes to the save prompt on closing the designer of a view that has no file name yet: nothing can be written, so the designer stays open with its changes.
    <Fact>
    Public Sub YesOnClosingTheDesignerOfAViewWithNoFileNameKeepsTheDesignerOpenWithItsChanges()
        GlobalVars.AppConnections.BindingTableFiltered = New DataTable("Results")
        ' An empty file name is the case of a view that has never been saved.
        GlobalVars.CQVFileName = ""
        GlobalVars.RunInfo.View = New ViewInfo()
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataMember = "Details"}
            report.Bands.Add(New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"})
            ' The layout is kept as text lines in the view, in the form LayoutLines gives it.
            GlobalVars.RunInfo.View.FinishedReport = LayoutLines(report)
        End Using

        ' A Windows Forms timer ticks only while messages are pumped, which the save prompt's
        ' modal loop does; on each tick it answers Yes to any visible "Save Changes" form.
        Using designer As New FinishedReporting(), person As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler person.Tick, Sub()
                                        ' ToList copies the matching forms first, since setting a
                                        ' modal form's DialogResult ends its dialog and may change
                                        ' OpenForms during the loop.
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Text = "Save Changes").ToList()
                                            f.DialogResult = DialogResult.Yes
                                        Next
                                    End Sub
            ' RefreshData gets the view and layout before OpenReport loads the same layout into
            ' the designer.
            Dim layout = GlobalVars.RunInfo.ReadFR(GlobalVars.RunInfo.View.FinishedReport)
            designer.RefreshData(GlobalVars.RunInfo.View, layout)
            designer.ReportDesigner1.OpenReport(layout)
            designer.Show()
            ' Marking the report changed makes Close go through the save prompt.
            designer.ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Changed

            designer.Close()

            ' Still visible after Close means the close was cancelled, and the changed state shows
            ' the edits were kept.
            Assert.True(designer.Visible)
            Assert.Equal(DevExpress.XtraReports.UserDesigner.ReportState.Changed, designer.ReportDesigner1.ActiveDesignPanel.ReportState)
            ' The timer is stopped before the report is marked saved, so it answers no later
            ' prompt.
            person.Enabled = False
            ' Marked saved so nothing counts as an unsaved change when the Using block disposes
            ' the designer.
            designer.ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Saved
        End Using
    End Sub

    ' Once the designer has been open, a finished-report layout kept as report code rather than XML is still not built
    ' inside VDM's own process: old layouts reach it only as XML from the converter.
    <Fact>
    Public Sub ALayoutKeptAsCodeIsNotBuiltInVdmAfterTheDesignerHasBeenOpen()
        GlobalVars.AppConnections.BindingTableFiltered = New DataTable("Results")
        GlobalVars.CQVFileName = ""
        GlobalVars.RunInfo.View = New ViewInfo()
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataMember = "Details"}
            report.Bands.Add(New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"})
            GlobalVars.RunInfo.View.FinishedReport = LayoutLines(report)
        End Using
        ' The designer is opened, shown and disposed first, so the later load runs only after a
        ' designer has been open in this process.
        Using designer As New FinishedReporting()
            Dim layout = GlobalVars.RunInfo.ReadFR(GlobalVars.RunInfo.View.FinishedReport)
            designer.RefreshData(GlobalVars.RunInfo.View, layout)
            designer.ReportDesigner1.OpenReport(layout)
            designer.Show()
            ' Marked saved so disposing the designer meets no unsaved changes.
            designer.ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Saved
        End Using

        ' The lines form C# report code: a class deriving from XtraReport whose
        ' InitializeComponent creates a Detail band and adds it.
        Dim code As New ArrayList From {
            "public class Orders : DevExpress.XtraReports.UI.XtraReport {", " private void InitializeComponent() {",
            "  this.Detail = new DevExpress.XtraReports.UI.DetailBand();",
            "  this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {", "  this.Detail});", " }", "}"}
        ' The load must throw InvalidOperationException; Dispose is reached only if a report came
        ' back.
        Assert.Throws(Of InvalidOperationException)(Sub() ReportLayoutLoader.LoadReportXtraReport(code).Dispose())
    End Sub

    ' A subreport kept in the view (its layout and link) is loaded into the viewer's report and given the view's rows.
    <Fact>
    Public Sub ASubreportKeptInTheViewGetsItsLayoutAndTheViewsRowsInTheViewer()
        Dim rows As New DataTable("Results")
        rows.Columns.Add("Product")
        rows.Rows.Add("Bolts") : rows.Rows.Add("Nuts")
        GlobalVars.AppConnections.BindingTableFiltered = rows
        GlobalVars.RunInfo.View = New ViewInfo()
        Dim view = GlobalVars.RunInfo.View
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataMember = "Details"}, lines As New DevExpress.XtraReports.UI.XtraReport()
            Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            ' The subreport control has no ReportSource here; the link added below ties its name
            ' to the stored subreport layout.
            detail.Controls.Add(New DevExpress.XtraReports.UI.XRSubreport() With {.Name = "LinesSubreport"})
            report.Bands.Add(detail)
            Dim linesDetail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            Dim product As New DevExpress.XtraReports.UI.XRLabel() With {.Name = "lblProduct"}
            product.ExpressionBindings.Add(New DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Product]"))
            linesDetail.Controls.Add(product)
            lines.Bands.Add(linesDetail)
            view.FinishedReport = LayoutLines(report)
            ' The stored subreport is kept under the name Lines, which the link's Report field
            ' refers to.
            view.SubReports.Add(New FRSubReport() With {.Name = "Lines", .Report = LayoutLines(lines)})
            ' SubReport names the control in the main layout and Report names the stored layout,
            ' so the viewer can match LinesSubreport to Lines.
            view.SubReportLinks.Add(New SubReportLink() With {.SubReport = "LinesSubreport", .Report = "Lines"})
        End Using

        Using viewer As New FinishedReportingViewer()
            viewer.Show()
            Dim shown = DirectCast(viewer.DocumentViewer1.DocumentSource, DevExpress.XtraReports.UI.XtraReport)
            ' Single requires exactly one subreport control in the shown report, and its
            ' ReportSource must have been filled.
            Dim subreport = shown.AllControls(Of DevExpress.XtraReports.UI.XRSubreport)().Single().ReportSource
            Assert.Equal({"lblProduct"}, subreport.AllControls(Of DevExpress.XtraReports.UI.XRLabel)().Select(Function(c) c.Name).ToArray())
            ' The subreport's DataSource must be a DataSet holding a table named by its
            ' DataMember, and that table's rows, Bolts and Nuts, are the ones in the filtered
            ' binding table.
            Assert.Equal({"Bolts", "Nuts"}, DirectCast(subreport.DataSource, DataSet).Tables(subreport.DataMember).Rows.Cast(Of DataRow)().Select(Function(r) r("Product").ToString()).ToArray())
        End Using
    End Sub

    ' A report's own parameter, not one made from a view parameter, stays in the viewer when the view has no parameters.
    <Fact>
    Public Sub AReportsOwnParameterStaysInTheViewerWhenTheViewHasNoParameters()
        GlobalVars.AppConnections.BindingTableFiltered = New DataTable("Results")
        GlobalVars.RunInfo.View = New ViewInfo()
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataMember = "Details"}
            ' The value is kept as the string "100"; the view itself is left with no parameters.
            report.Parameters.Add(New DevExpress.XtraReports.Parameters.Parameter() With {.Name = "MinAmount", .Description = "Smallest amount shown", .Value = "100"})
            GlobalVars.RunInfo.View.FinishedReport = LayoutLines(report)
        End Using

        Using viewer As New FinishedReportingViewer()
            viewer.Show()
            Dim shown = DirectCast(viewer.DocumentViewer1.DocumentSource, DevExpress.XtraReports.UI.XtraReport)
            ' The array must match exactly, so the viewer neither drops MinAmount nor adds a
            ' parameter of its own.
            Assert.Equal({"MinAmount"}, shown.Parameters.Select(Function(p) p.Name).ToArray())
        End Using
    End Sub

    ' A chart with no table of its own, whose argument column is in both the Details and the Summary table, binds to the first of them, Details.
    <Fact>
    Public Sub AChartWhoseArgumentIsInBothTablesBindsToTheDetailsTableInTheViewer()
        Dim rows As New DataTable("Results")
        rows.Columns.Add("Region") : rows.Columns.Add("Amount", GetType(Decimal))
        rows.Rows.Add("North", 120.5D) : rows.Rows.Add("South", 75D)
        ' Both tables have a Region column, so the chart's argument alone cannot choose between
        ' them.
        Dim totals As New DataTable("Filtered Summary")
        totals.Columns.Add("Region") : totals.Columns.Add("Orders", GetType(Integer))
        totals.Rows.Add("North", 1) : totals.Rows.Add("South", 1)
        GlobalVars.AppConnections.BindingTableFiltered = rows
        GlobalVars.dtSummaryFiltered = totals
        ' Multi asks for a report over more than one table.
        GlobalVars.RunInfo.View = New ViewInfo() With {.FinishedReportDatatable = "Multi"}
        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataMember = "Details"}
            Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            Dim chart As New DevExpress.XtraReports.UI.XRChart() With {.Name = "chtRegions"}
            ' The series names an argument and a value column but the chart names no table of its
            ' own.
            Dim series As New DevExpress.XtraCharts.Series("Amounts", DevExpress.XtraCharts.ViewType.Bar) With {.ArgumentDataMember = "Region"}
            series.ValueDataMembers.Add("Amount")
            chart.Series.Add(series)
            detail.Controls.Add(chart)
            report.Bands.Add(detail)
            GlobalVars.RunInfo.View.FinishedReport = LayoutLines(report)
        End Using

        Using viewer As New FinishedReportingViewer()
            viewer.Show()
            Dim shown = DirectCast(viewer.DocumentViewer1.DocumentSource, DevExpress.XtraReports.UI.XtraReport)
            ' The expected member is "Details", the name the viewer gives the results, not
            ' "Results", the DataTable's own name.
            Assert.Equal("Details", shown.AllControls(Of DevExpress.XtraReports.UI.XRChart)().Single().DataMember)
        End Using
    End Sub

    ' A chart bound to a table without a name keeps its rows when the report's bound data goes to the detached render
    ' check and comes back.
    <Fact>
    Public Sub AChartsUnnamedTableComesBackFromTheRenderChecksState()
        ' The table is created without a name, so it cannot be keyed by its table name.
        Dim months As New DataTable()
        months.Columns.Add("Month")
        months.Rows.Add("Jan") : months.Rows.Add("Feb")
        Using report As New DevExpress.XtraReports.UI.XtraReport()
            Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            detail.Controls.Add(New DevExpress.XtraReports.UI.XRChart() With {.Name = "chtMonths", .DataSource = months})
            report.Bands.Add(detail)
            Dim root As New DataSet()
            ' Capture gets the report with one empty DataSet passed twice; the captured data is
            ' turned into the state handed over for the render check.
            Dim state = FinishedReportDesignerBoundData.Capture(report, root, root).ToScriptWorkerState()
            Dim restored = FinishedReportDesignerBoundData.FromScriptWorkerState(state)
            ' The restored source is keyed "component:" followed by the chart's name, and its two
            ' rows must survive the trip in order.
            Assert.Equal({"Jan", "Feb"}, DirectCast(restored.Sources("component:chtMonths"), DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("Month").ToString()).ToArray())
        End Using
    End Sub

    ' A multi-table report's subreport whose pivot grid sits in a panel on a band is bound and handed to the subreport in the designer.
    <Fact>
    Public Sub ASubreportWithAPivotInAPanelIsBoundInAMultiReport()
        Dim view As New ViewInfo()
        Using stock As New DevExpress.XtraReports.UI.XtraReport()
            Dim panel As New DevExpress.XtraReports.UI.XRPanel() With {.Name = "panelStock"}
            ' The pivot grid sits inside a panel rather than directly on the band, so finding it
            ' needs a search through nested controls.
            panel.Controls.Add(New DevExpress.XtraReports.UI.XRPivotGrid() With {.Name = "pivotStock", .DataMember = "Stock"})
            Dim stockDetail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            stockDetail.Controls.Add(panel)
            stock.Bands.Add(stockDetail)
            view.SubReports.Add(New FRSubReport() With {.Name = "Stock", .Report = LayoutLines(stock)})
        End Using
        view.SubReportLinks.Add(New SubReportLink() With {.SubReport = "StockSubreport", .Report = "Stock"})
        Dim subreport As New DevExpress.XtraReports.UI.XRSubreport() With {.Name = "StockSubreport"}
        Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
        detail.Controls.Add(subreport)
        ' The designer is never shown here; UpdateReportDatasources is called directly on it.
        Using report As New DevExpress.XtraReports.UI.XtraReport(), designer As New FinishedReporting()
            report.Bands.Add(detail)

            ' An empty DataSet and "Multi" are passed with the main report and the view that holds
            ' the subreport layout and its link.
            designer.UpdateReportDatasources(New DataSet(), "Multi", report, view)

            ' ReportSource must have been set from the stored Stock layout, and the pivot inside
            ' its panel must be found by name.
            Assert.Equal({"pivotStock"}, subreport.ReportSource.AllControls(Of DevExpress.XtraReports.UI.XRPivotGrid)().Select(Function(c) c.Name).ToArray())
        End Using
    End Sub

    ' Pasting a copied chart back into the designer, where the copy gets a new name, leaves the chart it was copied from
    ' with the edits made to it after the copy.
    <Fact>
    Public Sub PastingACopiedChartKeepsTheEditsMadeToTheOriginalAfterTheCopy()
        Dim chart As New DevExpress.XtraReports.UI.XRChart() With {.Name = "chartSales"}
        chart.Series.Add(New DevExpress.XtraCharts.Series("2025", DevExpress.XtraCharts.ViewType.Bar))
        Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
        detail.Controls.Add(chart)
        Using report As New DevExpress.XtraReports.UI.XtraReport(), panel As New DevExpress.XtraReports.UserDesigner.XRDesignPanel()
            report.Bands.Add(detail)
            panel.OpenReport(report)
            ' The test's paste service is registered before Install, and the service fetched next
            ' is whatever the panel holds after both.
            panel.AddService(GetType(ComponentModel.Design.Serialization.ComponentSerializationService), New PasteAsNewChart())
            FinishedReportChartSerializationService.Install(panel)
            Dim service = DirectCast(panel.GetService(GetType(ComponentModel.Design.Serialization.ComponentSerializationService)), ComponentModel.Design.Serialization.ComponentSerializationService)
            Dim store = service.CreateStore()
            ' The chart is serialized while it still has only the 2025 series.
            service.Serialize(store, chart)
            ' This edit comes after the copy, so it is not in the stored state.
            chart.Series.Add(New DevExpress.XtraCharts.Series("2026", DevExpress.XtraCharts.ViewType.Bar))

            ' Pasting into the designer host's container adds the copy; the original chart must
            ' not be reset to the stored state.
            service.Deserialize(store, DirectCast(panel.GetService(GetType(ComponentModel.Design.IDesignerHost)), ComponentModel.Design.IDesignerHost).Container)

            ' The original keeps both series, 2025 from before the copy and 2026 from after.
            Assert.Equal({"2025", "2026"}, chart.Series.Cast(Of DevExpress.XtraCharts.Series)().Select(Function(x) x.Name).ToArray())
        End Using
    End Sub

    ' The designer's own paste as far as this test needs it: the stored chart comes back as a new chart under a new name.
    Private NotInheritable Class PasteAsNewChart
        Inherits ComponentModel.Design.Serialization.ComponentSerializationService
        ''' <summary>
        ''' This store holds nothing: Errors is an empty array, and Close and Save do nothing.
        ''' </summary>
        Private NotInheritable Class Store
            Inherits ComponentModel.Design.Serialization.SerializationStore
            Public Overrides ReadOnly Property Errors As Collections.ICollection = New Object() {}
            Public Overrides Sub Close()
            End Sub
            Public Overrides Sub Save(stream As Stream)
            End Sub
        End Class
        ''' <summary>
        ''' CreateStore and LoadStore each return a new empty store, so Deserialize never depends on
        ''' what was serialized.
        ''' </summary>
        Public Overrides Function CreateStore() As ComponentModel.Design.Serialization.SerializationStore
            Return New Store()
        End Function
        Public Overrides Function LoadStore(stream As Stream) As ComponentModel.Design.Serialization.SerializationStore
            Return New Store()
        End Function
        ''' <summary>
        ''' None of the serialize methods records anything in the store.
        ''' </summary>
        Public Overrides Sub Serialize(store As ComponentModel.Design.Serialization.SerializationStore, value As Object)
        End Sub
        Public Overrides Sub SerializeAbsolute(store As ComponentModel.Design.Serialization.SerializationStore, value As Object)
        End Sub
        Public Overrides Sub SerializeMember(store As ComponentModel.Design.Serialization.SerializationStore, owningObject As Object, member As ComponentModel.MemberDescriptor)
        End Sub
        Public Overrides Sub SerializeMemberAbsolute(store As ComponentModel.Design.Serialization.SerializationStore, owningObject As Object, member As ComponentModel.MemberDescriptor)
        End Sub
        ''' <summary>
        ''' Without a container there is nowhere to add a copy, so the result is empty.
        ''' </summary>
        Public Overrides Function Deserialize(store As ComponentModel.Design.Serialization.SerializationStore) As Collections.ICollection
            Return New Object() {}
        End Function
        Public Overrides Function Deserialize(store As ComponentModel.Design.Serialization.SerializationStore, container As ComponentModel.IContainer) As Collections.ICollection
            ' Each paste makes a new chart with no series, named chartSales2, so it is a separate
            ' component from chartSales; the array returned holds only that copy.
            Dim copy As New DevExpress.XtraReports.UI.XRChart() With {.Name = "chartSales2"}
            container.Add(copy, copy.Name)
            Return New Object() {copy}
        End Function
        ''' <summary>
        ''' DeserializeTo does nothing.
        ''' </summary>
        Public Overrides Sub DeserializeTo(store As ComponentModel.Design.Serialization.SerializationStore, container As ComponentModel.IContainer, validateRecycledTypes As Boolean, applyDefaults As Boolean)
        End Sub
    End Class

    ''' <summary>
    ''' Saves the report's layout XML to memory, decodes it as UTF-8 and splits it into lines; CRLF
    ''' is listed first so no line keeps a trailing CR, and None keeps empty entries, so "a" CRLF
    ''' "b" LF gives "a", "b" and an empty last line.
    ''' </summary>
    Private Shared Function LayoutLines(report As DevExpress.XtraReports.UI.XtraReport) As ArrayList
        Using stream As New MemoryStream()
            report.SaveLayoutToXml(stream)
            ' An ArrayList is returned because FinishedReport and FRSubReport.Report are given
            ' one.
            Return New ArrayList(Text.Encoding.UTF8.GetString(stream.ToArray()).Split({vbCrLf, vbLf}, StringSplitOptions.None))
        End Using
    End Function

    ' A report's border width, style and colour with every side empty show in the property grid as the default alone,
    ' and that text reads back.
    <Fact>
    Public Sub ABorderWithEverySideEmptyReadsBackFromTheGridsText()
        ' CObj on the last element gives the array literal Object as its element type, so the
        ' three different border classes sit in one array.
        For Each border In {New ReportProperties.BorderWidth With {.DefaultWidth = "2"}, New ReportProperties.BorderStyles With {.DefaultStyle = "Solid"}, CObj(New ReportProperties.BorderColor With {.DefaultColor = Drawing.Color.Red})}
            ' TypeDescriptor.GetConverter returns the converter that the property grid also uses
            ' for the type.
            Dim converter = ComponentModel.TypeDescriptor.GetConverter(border)
            Dim shown = converter.ConvertToString(border)
            ' The round trip must be stable: the shown text, read back and shown again, gives the
            ' same text for each of the three borders.
            Assert.Equal(shown, converter.ConvertToString(converter.ConvertFromString(shown)))
        Next
    End Sub

End Class
