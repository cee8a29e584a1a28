Imports System.Data
Imports System.Threading
Imports DevExpress.DashboardCommon

' The render worker switches that VDM.exe starts itself with; a Visualize dashboard kept in
' a view and shown again in the Visualize viewer.
Public Class RenderDashboardTests
    Implements IDisposable

    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "vdm-render-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedView As ViewInfo = GlobalVars.RunInfo.View
    Private ReadOnly savedFile As String = GlobalVars.CQVFileName

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Directory.CreateDirectory(home)
        GlobalVars.VDMSettings = New Settings()
        Directory.CreateDirectory(GlobalVars.VDMSettings.AppData)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.RunInfo.View = savedView
        GlobalVars.CQVFileName = savedFile
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Directory.Delete(home, True)
    End Sub

    ''' <summary>A view's result: amounts by region, 25.5 in all.</summary>
    Private Shared Function Sales() As DataTable
        Dim t As New DataTable("Details")
        t.Columns.Add("Region", GetType(String))
        t.Columns.Add("Amount", GetType(Decimal))
        t.Rows.Add("North", 10D) : t.Rows.Add("North", 5D) : t.Rows.Add("South", 7D) : t.Rows.Add("West", 3.5D)
        Return t
    End Function

    <Fact>
    Public Sub TheRenderSwitchesRunTheirWorkersInVdmExe()
        Dim data As New DataSet("Data")
        data.Tables.Add(Sales())
        Dim dashboard = VdmMcpVisualizeRenderWorker.RenderAsync(VdmMcpVisualizeNative.ExampleLayout(data.Tables(0)), data, CancellationToken.None).Result
        Assert.True(dashboard.Success, dashboard.ErrorMessage)
        Assert.Contains("""Item"":""chart1"",""DataSource"":""Detail"",""FilterString"":null,""VisibleDataFilterString"":null,""RootTotals"":[{""DataMember"":""Amount"",""SummaryType"":""Sum"",""Value"":25.5}]", dashboard.Evidence)

        Using report As New DevExpress.XtraReports.UI.XtraReport() With {.DataSource = data, .DataMember = "Details"}
            Dim detail As New DevExpress.XtraReports.UI.DetailBand() With {.Name = "Detail"}
            Dim label As New DevExpress.XtraReports.UI.XRLabel() With {.Name = "lblRegion"}
            label.DataBindings.Add("Text", Nothing, "Details.Region")
            detail.Controls.Add(label)
            report.Bands.Add(detail)
            Dim check = FinishedReportDesignerRenderWorker.ValidateAsync(report, Nothing, CancellationToken.None).Result
            Assert.True(check.Success, check.ErrorMessage)
            Assert.Contains("West", check.RenderedText)

            Dim layout As New MemoryStream()
            report.SaveLayoutToXml(layout)
            Dim inspection = VdmMcpSavedReportRender.ExecuteAsync(New VdmMcpSavedReportRenderRequest With {.Layout = layout.ToArray(), .Mode = "Details"}, data, Nothing, CancellationToken.None).Result
            Assert.True(inspection.Success, inspection.Phase & " " & inspection.FailureType)
            Assert.Equal(1, inspection.NativePageCount)
        End Using
    End Sub

    <Fact>
    Public Sub ADashboardKeptInTheViewShowsTheSameTotalsInTheVisualizeViewer()
        Dim table = Sales()
        GlobalVars.AppConnections.BindingTableFiltered = table
        GlobalVars.CQVFileName = Path.Combine(home, "Sales.vdm")
        GlobalVars.RunInfo.View = New ViewInfo()
        ' As the Visualize designer binds the view's result: a source named Detail, a grid and a chart on it.
        Dim dashboard As New Dashboard()
        Dim source As New DashboardObjectDataSource() With {.Name = "Detail", .DataSource = table}
        dashboard.DataSources.Add(source)
        Dim grid As New GridDashboardItem() With {.ComponentName = "grid1", .DataSource = source}
        grid.Columns.Add(New GridDimensionColumn(New Dimension("Region")))
        grid.Columns.Add(New GridMeasureColumn(New Measure("Amount", SummaryType.Sum)))
        Dim chart As New ChartDashboardItem() With {.ComponentName = "chart1", .DataSource = source}
        chart.Arguments.Add(New Dimension("Region"))
        chart.Panes(0).Series.Add(New SimpleSeries(SimpleSeriesType.Bar) With {.Value = New Measure("Amount", SummaryType.Count)})
        dashboard.Items.AddRange({grid, chart})
        KeepInTheView(dashboard)

        Using viewer As New VisualizeViewer()
            viewer.Show()
            Dim gridData = viewer.DashboardViewer1.GetItemData("grid1")
            Dim chartData = viewer.DashboardViewer1.GetItemData("chart1")
            Assert.Equal(25.5, CDbl(gridData.GetValue(gridData.GetMeasures()(0)).Value))
            Assert.Equal({"North=15", "South=7", "West=3.5"}, gridData.GetAxisPoints("Default").Select(Function(p) p.Value & "=" & CDbl(gridData.GetSlice(p).GetValue(gridData.GetMeasures()(0)).Value)).ToArray())
            Assert.Equal(4, CInt(chartData.GetValue(chartData.GetMeasures()(0)).Value))
        End Using
    End Sub

    ' Keeps the dashboard between the view file's Visualize markers as CustomView.SaveCustomQuery writes it, then reads it back.
    Private Shared Sub KeepInTheView(dashboard As Dashboard)
        IO.File.WriteAllText(GlobalVars.CQVFileName, "!!StartVisualizeData!!" & vbCrLf)
        Using stream As New FileStream(GlobalVars.CQVFileName, FileMode.Append)
            dashboard.SaveToXml(stream)
        End Using
        IO.File.AppendAllText(GlobalVars.CQVFileName, vbCrLf & "!!EndVisualizeData!!" & vbCrLf)
        CustomView.UpdateVisualizeDataArray(GlobalVars.RunInfo.View)
    End Sub

    ' A view parameter with a space in its name, refreshed through the main search (StartUpdateData): the dashboard
    ' keeps the one parameter Load made of it, Start_Date, now with the search's value.
    <Fact>
    Public Sub ARefreshFromTheSearchKeepsOneDashboardParameterForANameWithASpace()
        GlobalVars.AppConnections.BindingTableFiltered = Sales()
        GlobalVars.CQVFileName = Path.Combine(home, "Sales.vdm")
        GlobalVars.RunInfo.View = New ViewInfo()
        GlobalVars.RunInfo.View.Parameters.Add(New ViewParameter With {.Name = "?Start Date", .DataType = "String", .Value = "'North'"})
        Dim dashboard As New Dashboard()
        dashboard.DataSources.Add(New DashboardObjectDataSource() With {.Name = "Detail", .DataSource = Sales()})
        dashboard.Parameters.Add(New DashboardParameter("Start_Date", GetType(String), "West"))
        KeepInTheView(dashboard)

        Using viewer As New VisualizeViewer()
            viewer.Show()
            viewer.StartUpdateData()
            Assert.Equal({"Start_Date=North"}, viewer.DashboardViewer1.Dashboard.Parameters.Select(Function(p) p.Name & "=" & CStr(p.Value)).ToArray())
        End Using
    End Sub

    ' A dashboard whose source holds a calculated field, open in the Visualize viewer: the construction summary handed to
    ' Bridgit lists that field (the field nodes sit inside the root element).
    <Fact>
    Public Sub TheVisualizeViewersBridgitSummaryListsTheDashboardsCalculatedField()
        GlobalVars.AppConnections.BindingTableFiltered = Sales()
        GlobalVars.CQVFileName = Path.Combine(home, "Sales.vdm")
        GlobalVars.RunInfo.View = New ViewInfo()
        Dim dashboard As New Dashboard()
        Dim source As New DashboardObjectDataSource() With {.Name = "Detail", .DataSource = Sales()}
        source.CalculatedFields.Add(New CalculatedField("Doubled", "[Amount] * 2"))
        dashboard.DataSources.Add(source)
        KeepInTheView(dashboard)

        Using viewer As New VisualizeViewer()
            viewer.Show()
            Application.DoEvents()
            Dim context As ReportViewerVoiceContext = Nothing
            Assert.True(ReportViewerVoiceContextRegistry.TryGet(viewer.BridgitViewerChatId, context))
            Assert.Contains("Calculated field definitions found: 1" & vbCrLf & "- name=Doubled; expression=[Amount] * 2", Text.Encoding.UTF8.GetString(context.ConstructionArtifactBytes))
        End Using
    End Sub

    ' The Visualize page's Slide Show Interval and Refresh Interval: the seconds and minutes typed there are those the
    ' viewer's slideshow and refresh wait.
    <Fact>
    Public Sub TheIntervalsTypedOnTheVisualizeRibbonAreTheViewersSlideshowAndRefreshIntervals()
        GlobalVars.RunInfo.View = New ViewInfo() With {.VisualizeSlideShow = True, .VisualizeAutoRefresh = True}
        Dim main = ViewRunTests.DefaultMain(), unused = main.Handle
        main.VisualizeCategory.Visible = True : main.RbnPageVisualize.Visible = True ' as a run of a view with a dashboard shows its page
        Assert.Equal({"Visualize", "Visualize"}, {ViewRunTests.PageOf(main.BarItemSlideshowInterval), ViewRunTests.PageOf(main.BarItemRefreshInterval)})
        ViewRunTests.OnRibbon(main.BarItemSlideshowInterval).Text = "45"
        ViewRunTests.OnRibbon(main.BarItemRefreshInterval).Text = "2"

        Using viewer As New VisualizeViewer()
            viewer.Show()
            Assert.Equal(45000, viewer.TmrVisualizeSlideshow.Interval)
            Assert.Equal(120000, viewer.TmrVisualizeRefresh.Interval)
        End Using
    End Sub

    ' A dashboard kept in the view, opened again in the Visualize designer and left as it is: the item controls built
    ' while it loads are no change, so the view is not marked changed and closing asks nothing.
    <Fact>
    Public Sub ADashboardKeptInTheViewOpensInTheDesignerWithNoChangeMarked()
        Dim table = Sales()
        GlobalVars.AppConnections.BindingTableFiltered = table
        GlobalVars.CQVFileName = Path.Combine(home, "Sales.vdm")
        GlobalVars.RunInfo.View = New ViewInfo()
        GlobalVars.ViewChangesMade = False
        Dim dashboard As New Dashboard()
        Dim source As New DashboardObjectDataSource() With {.Name = "Detail", .DataSource = table}
        dashboard.DataSources.Add(source)
        Dim card As New CardDashboardItem() With {.ComponentName = "card1", .DataSource = source}
        card.Cards.Add(New Card(New Measure("Amount", SummaryType.Sum)))
        dashboard.Items.Add(card)
        KeepInTheView(dashboard)

        Using designer As New Visualize()
            designer.Show()
            Assert.Equal("card1", designer.DashboardDesigner1.Dashboard.Items.Single().ComponentName)
            Assert.Equal("Visualize", designer.Text)
            Assert.False(GlobalVars.ViewChangesMade)
        End Using
    End Sub

    ' A designer plan on a dashboard with two tab containers puts texts in their tabs: by the tab's name alone, and by
    ' the container with its tab. Each names one tab, so the plan has no issue.
    <Fact>
    Public Sub ADesignerPlanPlacesItemsInTabsOfOneOfTwoTabContainers()
        Dim dashboard As New Dashboard()
        For Each name In {"Sales", "Costs"}
            Dim tabs As New TabContainerDashboardItem() With {.ComponentName = "tabs" & name, .Name = "tabs" & name}
            tabs.CreateTabPage().Name = name
            dashboard.Items.Add(tabs)
        Next
        Dim steps = {New VisualizeDesignerOperation With {.operation = "add_text", .itemName = "note1", .text = "Hi", .tabName = "Sales"},
                     New VisualizeDesignerOperation With {.operation = "add_text", .itemName = "note2", .text = "Hi", .containerItemName = "tabsCosts", .tabName = "Costs"}}
        Using designer As New Visualize()
            Assert.Empty(DirectCast(GetType(Visualize).GetMethod("ValidateVisualizeDesignerOperations", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(designer, {dashboard, steps}), List(Of String)))
        End Using
    End Sub

    ' A Union All VoV built as a data set, its dashboard kept in the view and opened again in the designer: the Detail
    ' source the card is bound to gets the VoV's rows, with no second Detail beside it.
    <Fact>
    Public Sub AUnionAllVoVDashboardOpensInTheDesignerWithItsOwnDetailSourceRefreshed()
        GlobalVars.AppConnections.BindingTableFiltered = Sales()
        GlobalVars.dtSummaryFiltered = Sales()
        GlobalVars.CQVFileName = Path.Combine(home, "Sales.vdmv")
        GlobalVars.RunInfo.View = New ViewInfo() With {.VoVOption = "BuildDataSet"}
        GlobalVars.RunInfo.View.VoVSettings.UnionAll = True
        Dim dashboard As New Dashboard()
        Dim source As New DashboardObjectDataSource() With {.Name = "Detail"}
        dashboard.DataSources.Add(source)
        dashboard.Items.Add(New CardDashboardItem() With {.ComponentName = "card1", .DataSource = source})
        KeepInTheView(dashboard)

        Using designer As New Visualize()
            designer.Show()
            Dim shown = designer.DashboardDesigner1.Dashboard
            Assert.Equal({"Detail", "Summary"}, shown.DataSources.Select(Function(d) d.Name).ToArray())
            Assert.Equal(4, DirectCast(DirectCast(DirectCast(shown.Items.Single(), CardDashboardItem).DataSource, DashboardObjectDataSource).DataSource, DataTable).Rows.Count)
        End Using
    End Sub

    ' Two designer windows open, a preview prepared in the older one: its candidate is rendered on its own dashboard.
    <Fact>
    Public Sub APreviewPreparedInTheOlderOfTwoDesignersRendersOnItsOwnDashboard()
        Using older As New Visualize(), newer As New Visualize()
            For Each pair In {(older, "olderCard"), (newer, "newerCard")}
                pair.Item1.Show()
                Dim dashboard As New Dashboard()
                dashboard.Items.Add(New CardDashboardItem() With {.ComponentName = pair.Item2})
                pair.Item1.DashboardDesigner1.Dashboard = dashboard
            Next
            Dim candidateType = GetType(Visualize).GetNestedType("VisualizeDesignerCandidate", Reflection.BindingFlags.NonPublic)
            Dim candidate = Activator.CreateInstance(candidateType, True)
            candidateType.GetProperty("Dashboard").SetValue(candidate, older.DashboardDesigner1.Dashboard)
            Dim render = DirectCast(GetType(Visualize).GetMethod("RenderVisualizeDesignerCandidateOnUiAsync", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {candidate, CancellationToken.None, New Func(Of Boolean)(Function() True)}), Task)
            While Not render.IsCompleted : Application.DoEvents() : End While
            Dim rendered = render.GetType().GetProperty("Result").GetValue(render)
            Assert.Contains("olderCard", CStr(candidateType.GetProperty("Visualization").GetValue(rendered)))
        End Using
    End Sub

    ''' The Visualize designer's ribbon shows its Home page with the program's Save (which keeps the dashboard in the view file), and the designer fills the window below it.
    <Fact>
    Public Sub TheVisualizeDesignersSaveStandsOnItsRibbonAndTheDesignerFillsTheWindow()
        Using designer As New Visualize()
            Assert.Same(designer.btnSave, designer.RibbonControl1.Pages.Cast(Of DevExpress.XtraBars.Ribbon.RibbonPage)().Single(Function(p) p.Text = "Home").Groups(0).ItemLinks(0).Item)
            Assert.Equal(DockStyle.Fill, designer.DashboardDesigner1.Dock)
        End Using
    End Sub

    ' Insights' Select Data on a page whose pane holds a pivot: the snapshot a person picks with Load becomes the pivot's data.
    <Fact>
    Public Sub SelectDataLoadsThePickedSnapshotIntoAnInsightsPivot()
        Dim run = Path.Combine(home, "Insights", "Sales", "Daily", "Run1")
        Directory.CreateDirectory(run)
        GlobalVars.VDMSettings.InsightsDirectory = Path.Combine(home, "Insights") & "/"
        Dim data As New DataSet("Data")
        data.Tables.Add(Sales())
        data.WriteXml(Path.Combine(run, "a.xml"), XmlWriteMode.WriteSchema)
        Using insights As New Insights(), pivot As New DevExpress.XtraPivotGrid.PivotGridControl(), person As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler person.Tick, Sub()
                                        For Each f In Application.OpenForms.OfType(Of InsightsDataSelection)().Where(Function(x) x.Visible).ToList()
                                            f.btnLoad.PerformClick()
                                        Next
                                    End Sub
            GlobalVars.widthscale = 1 : GlobalVars.heightscale = 1 ' as the start sets them
            insights.Show()
            insights.BtnAddPage.PerformClick()
            Dim page = DirectCast(GetType(Insights).GetField("Settings", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(insights), InsightsSettings).SelectedPage
            page.Panes(0).Schedule = "Sales" : page.Panes(0).View = "Daily" : page.Panes(0).Execution = "Run1" : page.Panes(0).ControlType = "PivotGrid"
            page.Created = True
            insights.NavigationPaneInsights.SelectedPage.Controls(0).Controls.Add(pivot)
            insights.BtnSelectData.PerformClick()
            Assert.Equal(4, DirectCast(pivot.DataSource, DataTable).Rows.Count)
        End Using
    End Sub

    ' Insights' New Layout with unsaved pages: Yes, then Cancel in the Save As dialog, keeps the pages.
    <Fact>
    Public Sub NewLayoutKeepsTheUnsavedPagesWhenTheirSaveAsIsCancelled()
        Using insights As New Insights(), person As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler person.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x IsNot insights).ToList()
                                            f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = If(f.Text = "Save Changes", "Yes", "Cancel"))?.PerformClick()
                                        Next
                                    End Sub
            GlobalVars.widthscale = 1 : GlobalVars.heightscale = 1
            insights.Show()
            insights.BtnNewLayout.PerformClick()
            insights.BtnAddPage.PerformClick()
            insights.BtnNewLayout.PerformClick()
            Assert.Equal(1, insights.NavigationPaneInsights.Pages.Count)
        End Using
    End Sub

    ' Insights' Save on a layout opened from another folder than the layouts folder writes the opened file.
    <Fact>
    Public Sub SaveWritesTheLayoutFileThatWasOpenedFromAnotherFolder()
        Dim file = Path.Combine(home, "Elsewhere", "Sales.vdmi")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim layout As New DataTable("Insights")
        For Each c In {"PageName", "PageCaption", "PageTemplate", "PaneName", "PaneControlType", "PaneSchedule", "PaneExecution", "PanePaneLocation", "PaneView"} : layout.Columns.Add(c) : Next
        layout.WriteXml(file, XmlWriteMode.WriteSchema)
        Using insights As New Insights()
            GlobalVars.widthscale = 1 : GlobalVars.heightscale = 1
            insights.Show()
            GetType(Insights).GetMethod("LoadLayouts", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(insights, {file}) ' as Open does with the picked file
            insights.BtnAddPage.PerformClick()
            insights.BtnSave.PerformClick()
        End Using
        Dim saved As New DataTable
        saved.ReadXml(file)
        Assert.Equal(1, saved.Rows.Count)
    End Sub

End Class
