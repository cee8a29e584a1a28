' A view on a MariaDB database of customers and their orders: built (the SQL statement from tables,
' fields and links), run (rows and summary totals, transposed details, a view of views' merge by group keys) and saved (also with its data) and opened back, through VDMMain.
Public Class ViewRunTests
    Implements IDisposable

    Private ReadOnly configHome As String = Path.Combine(Path.GetTempPath(), "vdm-run-" & Guid.NewGuid().ToString("N"))
    ' The window's default instance, the one the program's modules reach as VDMMain.
    Private ReadOnly Main As VDMMain = DefaultMain()

    Friend Shared Function DefaultMain() As VDMMain
        Dim myProject = GetType(VDMMain).Assembly.GetType("My.MyProject")
        Dim forms = myProject.GetProperty("Forms", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty("VDMMain").GetValue(forms), VDMMain)
    End Function

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome)
        Directory.CreateDirectory(configHome)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "vdm-tests-registry"))
        GlobalVars.SetProcessID()
        GlobalVars.CommandLineArgs = New String() {}
        GlobalVars.VDMSettings = New Settings()
        GlobalVars.GetVDMOptions()
        MariaDb.CreateDatabase("vdm_viewrun",
            "CREATE TABLE customers (id INT PRIMARY KEY, name VARCHAR(40), city VARCHAR(40))",
            "CREATE TABLE orders (id INT PRIMARY KEY, customer_id INT, amount DECIMAL(10,2), FOREIGN KEY (customer_id) REFERENCES customers(id))",
            "CREATE TABLE cities (name VARCHAR(40) PRIMARY KEY, country VARCHAR(40))",
            "INSERT INTO customers VALUES (1,'Ada','Berlin'),(2,'Bob','Paris'),(3,'Cy','Berlin'),(4,'Di','Rome')",
            "INSERT INTO orders VALUES (1,1,10.50),(2,1,20.00),(3,2,5.25),(4,2,7.75),(5,2,12.00),(6,3,3.00),(7,3,4.00),(8,4,100.00),(9,4,1.00),(10,1,2.25),(11,3,6.50),(12,4,8.00)")
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.AppConnections.AddConnection("RunDB", "MySQL", "vdm_viewrun", MariaDb.Server, MariaDb.User, MariaDb.Password, False, "3306", "", False, "", False)
        GlobalVars.AppConnections.SetConnection("RunDB")
        Assert.True(GlobalVars.AppConnections.OpenConnection("RunDB"))
        GlobalVars.RunInfo = New CurrentInfo()
        Dim unused = Main.Handle
        Main.chkUseAdvancedQuery.Checked = False ' the window is shared: a test run before may have left its advanced query ticked
        CallMain("ResetTLGroup", False) : CallMain("ResetTLSummary", False) : CallMain("ResetTLFilter", False) ' and its group, sum and filter rows: a search then sums them on a thread whose end came in a later test
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.AppConnections.CloseConnection("RunDB")
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.HasSavedData = False
        GlobalVars.CQVFileName = "" ' a view of views run leaves its .vdmv here, and a search of a .vdmv runs it again
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        Directory.Delete(configHome, True)
    End Sub

    ''' Makes the native windows from the window down to c, as the shown window has them, so places on screen can be read.
    Friend Shared Sub MakeWindows(c As System.Windows.Forms.Control)
        Dim chain As New List(Of System.Windows.Forms.Control)
        Do While c IsNot Nothing : chain.Insert(0, c) : c = c.Parent : Loop
        chain.ForEach(Sub(x) GC.KeepAlive(x.Handle))
    End Sub

    Friend Shared Function OnScreen(c As System.Windows.Forms.Control) As Drawing.Rectangle
        Return c.RectangleToScreen(c.ClientRectangle)
    End Function

    ''' The tool strip item that shows a ribbon item in its page's drop-down, where a person types in it or picks from it.
    Friend Shared Function OnRibbon(item As DevExpress.XtraBars.BarItem) As ToolStripItem
        Dim ribbon = DefaultMain().l
        ribbon.ForceInitialize()
        Return ribbon.MenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(p) p.DropDownItems.Cast(Of ToolStripItem)()).First(Function(v) item.Links.Contains(TryCast(v.Tag, DevExpress.XtraBars.BarItemLink)))
    End Function

    ''' The ribbon page whose drop-down shows the item.
    Friend Shared Function PageOf(item As DevExpress.XtraBars.BarItem) As String
        Return CType(OnRibbon(item).Owner, ToolStripDropDown).OwnerItem.Text
    End Function

    Private Function Connection() As ConnectionSchema
        Return GlobalVars.AppConnections.ReturnConnection("RunDB")
    End Function

    Private Function CallMain(name As String, ParamArray args As Object()) As Object
        Dim method = GetType(VDMMain).GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Return method.Invoke(Main, args)
    End Function

    ''' The view a person builds by adding name and city of customers and the orders' amount, and
    ''' linking orders.customer_id to customers.id.
    Private Sub BuildView()
        Dim view = GlobalVars.RunInfo.View
        For Each table In {"customers", "orders"}
            view.ReportTables.Add(New VDMTable With {.TableName = table, .TableAlias = table, .Connection = "RunDB"})
            view.SourceTables.Add(table)
            VDMLinking.GetTableFields(view, table, table, "", "RunDB")
        Next
        For Each field In {"customers.name", "customers.city", "orders.amount"}
            view.ReportFields.Add(New ReportField With {.Table = field.Split("."c)(0), .Field = field.Split("."c)(1), .Type = "Data Field", .Connection = "RunDB"})
            view.ReportFields.Last().InsertToList(True, view)
        Next
        Dim orders = view.ReportTables(1)
        orders.Links.Add(New VDMTableLink With {.SourceTable = "orders", .SourceField = "customer_id", .DestinationTable = "customers", .DestinationField = "id", .Type = "Implicit"})
        view.VDMSourceTables.Add(orders)
    End Sub

    <Fact>
    Public Sub BuildingAViewMakesTheSqlStatementFromItsTablesFieldsAndLinks()
        BuildView()
        CallMain("ResetTLGroup", True)
        CallMain("ResetTLSummary", True)
        Main.TLGrouping.Nodes(0).SetValue(0, "customers.city")
        Main.TLSummary.Nodes(0).SetValue(0, "orders.amount")
        Main.TLSummary.Nodes(0).SetValue(1, "Sum")

        CallMain("StartPrep", Connection())

        Assert.Equal("SELECT customers.name, customers.city, orders.amount FROM orders orders,customers customers WHERE  orders.customer_id = customers.id", Connection().Query.Trim())
        Assert.StartsWith("SELECT customers.city,SUM(orders.amount) FROM orders orders,customers customers  WHERE  orders.customer_id = customers.id Group By customers.city", GlobalVars.SearchStringSummary)
        Assert.True(Main.NavPageFSGS.Contains(Main.TLGrouping) AndAlso Main.NavPageFSGS.Contains(Main.TLSummary), "the grouping and summary lists stand on the Filter, Sort, Group And Sum page")
    End Sub

    ' An implicit link whose operand is OR: the statement ends with the link's condition, not with its operand.
    <Fact>
    Public Sub AnImplicitLinkJoinedByOrLeavesNoOperandAtTheEndOfTheStatement()
        BuildView()
        GlobalVars.RunInfo.View.ReportTables(1).Links(0).Operand = "OR"

        CallMain("StartPrep", Connection())

        Assert.Equal("SELECT customers.name, customers.city, orders.amount FROM orders orders,customers customers WHERE  orders.customer_id = customers.id", Connection().Query.Trim())
    End Sub

    ' In advanced filtering an expression's condition may start its # part with OR; it is still filtered on.
    <Fact>
    Public Sub AnAdvancedFilterExpressionPartStartingWithOrIsKept()
        BuildView()
        GlobalVars.RunInfo.View.AdvancedFilteringOption = True
        Main.txtFilterStatement.Text = "customers.city = 'Berlin' #OR @VDMEX.Big > 5#"

        CallMain("StartPrep", Connection())
        Main.txtFilterStatement.Text = ""

        Assert.Contains("@VDMEX.Big > 5", GlobalVars.ExpressionFilters.Cast(Of String)())
    End Sub

    ' Answering No to disabling advanced filtering puts the box back and keeps the expression filters.
    <Fact>
    Public Sub CancellingTheDisablingOfAdvancedFilteringKeepsItsFilters()
        Main.chkAdvFiltering.Checked = True
        GlobalVars.ExpressionFilters.Add("@VDMEX.Big > 5")
        GetType(VDMMain).GetField("CancelDisableAdvFilter", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Main, True)

        Main.chkAdvFiltering.Checked = False
        Dim kept = GlobalVars.ExpressionFilters.Cast(Of String)().ToList()
        Dim checkedAgain = Main.chkAdvFiltering.Checked
        Main.chkAdvFiltering.Checked = False

        Assert.True(checkedAgain)
        Assert.Contains("@VDMEX.Big > 5", kept)
    End Sub

    ' A quarter word whose quarter has a typo goes into the filter as typed, as other words with a typo do.
    <Fact>
    Public Sub AQuarterWordWithATypoGoesIntoTheFilterAsTyped()
        Assert.Equal("orders.amount = @QQUARTER1YEARSAGOSTARTDATE", CallMain("ProcessReservedWord", "@QQUARTER1YEARSAGOSTARTDATE", "orders.amount", "Equals", "orders", "amount"))
    End Sub

    ' A detail expression whose placeholder is not among the result's columns (as with a query of one's own) is added
    ' after them; the result keeps all its columns.
    <Fact>
    Public Sub ADetailExpressionWithoutItsPlaceholderKeepsTheResultColumns()
        Dim result As New DataTable()
        result.Columns.Add("name") : result.Columns.Add("amount", GetType(Decimal))
        result.Rows.Add("Ada", 10.5D) : result.Rows.Add("Bob", 5.25D)
        Main.dvgReportResults.DataSource = result
        CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).PopulateColumns()
        GlobalVars.RunInfo.View.EmbededExpressions.Add(New VDMExpression With {.Name = "Twice", .DetailExpression = True, .Expression = "[amount] * 2", .DataType = "System.Decimal"})
        GlobalVars.ExpressionFields = New ArrayList From {"@VDMEX.Twice"}
        Try
            Main.InsertExpressions("Detail", CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView), result)
        Finally
            GlobalVars.ExpressionFields = New ArrayList()
        End Try

        Assert.Equal({"name", "amount", "@VDMEX.Twice"}, result.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("Ada", result.Rows(0)("name"))
    End Sub

    ' An expression that uses another whose name begins with its own ("Tax" uses "TaxRate") comes after it.
    <Fact>
    Public Sub AnExpressionUsingOneWhoseNameBeginsWithItsOwnComesAfterIt()
        Dim result As New DataTable()
        result.Columns.Add("name") : result.Columns.Add("amount", GetType(Decimal))
        result.Rows.Add("Ada", 10.5D)
        Main.dvgReportResults.DataSource = result
        CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).PopulateColumns()
        GlobalVars.RunInfo.View.EmbededExpressions.Add(New VDMExpression With {.Name = "Tax", .DetailExpression = True, .Expression = "[@VDMEX.TaxRate] * [amount]", .DataType = "System.Decimal"})
        GlobalVars.RunInfo.View.EmbededExpressions.Add(New VDMExpression With {.Name = "TaxRate", .DetailExpression = True, .Expression = "0.2", .DataType = "System.Decimal"})
        GlobalVars.ExpressionFields = New ArrayList From {"@VDMEX.Tax", "@VDMEX.TaxRate"}
        Try
            Main.InsertExpressions("Detail", CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView), result)
        Finally
            GlobalVars.ExpressionFields = New ArrayList()
        End Try

        Assert.Equal({"name", "amount", "@VDMEX.TaxRate", "@VDMEX.Tax"}, result.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
    End Sub

    ' Cities linked into customers after orders are joined to them: the statement the knowledge tools take runs on the database.
    <Fact>
    Public Sub AKnowledgeQueryWithATableLinkedIntoTheJoinRuns()
        Dim view = GlobalVars.RunInfo.View
        For Each table In {"customers", "orders", "cities"}
            view.ReportTables.Add(New VDMTable With {.TableName = table, .TableAlias = table, .Connection = "RunDB"})
        Next
        view.ReportFields.Add(New ReportField With {.Table = "customers", .Field = "name", .Type = "Data Field", .Connection = "RunDB"})
        view.ReportTables(1).Links.Add(New VDMTableLink With {.SourceTable = "orders", .SourceField = "customer_id", .DestinationTable = "customers", .DestinationField = "id", .Type = "Left"})
        view.ReportTables(2).Links.Add(New VDMTableLink With {.SourceTable = "cities", .SourceField = "name", .DestinationTable = "customers", .DestinationField = "city", .Type = "Right"})
        view.VDMSourceTables.Add(view.ReportTables(1)) : view.VDMSourceTables.Add(view.ReportTables(2))

        Using con As New MySql.Data.MySqlClient.MySqlConnection($"Server={MariaDb.Server};Uid={MariaDb.User};Pwd={MariaDb.Password};Database=vdm_viewrun"), cmd = con.CreateCommand()
            con.Open()
            cmd.CommandText = "SELECT COUNT(*) FROM (" & VdmKnowledgeViewHelper.BuildCurrentViewQueryText(view, "RunDB") & ") q"
            Assert.Equal(12L, CLng(cmd.ExecuteScalar()))
        End Using
    End Sub

    ' A detail expression added to a sorted and filtered grid leaves the grid sorted and filtered as it was.
    <Fact>
    Public Sub ADetailExpressionKeepsTheGridsSortAndFilter()
        Dim result As New DataTable()
        result.Columns.Add("name") : result.Columns.Add("amount", GetType(Decimal))
        result.Rows.Add("Ada", 10.5D) : result.Rows.Add("Bob", 5.25D) : result.Rows.Add("Cy", 3D)
        Main.dvgReportResults.DataSource = result
        Dim view = CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        view.PopulateColumns()
        view.Columns("amount").SortOrder = DevExpress.Data.ColumnSortOrder.Ascending
        view.ActiveFilterString = "[amount] > 4"
        GlobalVars.RunInfo.View.EmbededExpressions.Add(New VDMExpression With {.Name = "Twice", .DetailExpression = True, .Expression = "[amount] * 2", .DataType = "System.Decimal"})
        GlobalVars.ExpressionFields = New ArrayList From {"@VDMEX.Twice"}
        Try
            Main.InsertExpressions("Detail", view, result)
            Assert.Equal("[amount] > 4", view.ActiveFilterString)
            Assert.Equal({"Bob", "Ada"}, {view.GetRowCellValue(0, "name"), view.GetRowCellValue(1, "name")})
        Finally
            GlobalVars.ExpressionFields = New ArrayList()
            view.ActiveFilterString = "" : view.SortInfo.Clear()
        End Try
    End Sub

    ' Show Advanced Detail in the home menu puts the statement the view runs into the advanced SQL editor.
    <Fact>
    Public Sub ShowAdvancedDetailShowsTheSqlStatementOfTheView()
        BuildView()
        Main.txtSQLAdvancedDetails.Text = ""

        Main.btnShowAdvancedDetail.PerformClick()
        System.Windows.Forms.Application.DoEvents() ' the end of the search it ran without a query, posted to the window

        Assert.Equal("SELECT customers.name, customers.city, orders.amount FROM orders orders,customers customers WHERE  orders.customer_id = customers.id", Main.txtSQLAdvancedDetails.Text.Trim())
    End Sub

    ' A person drags the first report field and lets it go below the last one: the view keeps all its fields.
    <Fact>
    Public Sub AReportFieldDroppedBelowTheLastStaysInTheView()
        Main.lstReportFields.Items.Clear() ' the window is shared: the list as a new view has it
        BuildView()
        Main.nbiTablesAndFields.Links(0).PerformClick() ' a person opens the Tables and Fields page
        MakeWindows(Main.lstReportFields)
        Dim first = Main.lstReportFields.GetItemRectangle(0)
        CallMain("LstReportFields_MouseDown", Main.lstReportFields, New MouseEventArgs(MouseButtons.Left, 1, first.X + 2, first.Y + 2, 0))
        Dim below = New Drawing.Point(2, Main.lstReportFields.GetItemRectangle(2).Bottom + 4)
        Assert.True(Main.lstReportFields.ClientRectangle.Contains(below))
        Dim onScreen = Main.lstReportFields.PointToScreen(below)

        CallMain("LstReportFields_DragDrop", Main.lstReportFields, New DragEventArgs(New DataObject(DataFormats.Text, "0"), 0, onScreen.X, onScreen.Y, DragDropEffects.Move, DragDropEffects.Move))

        Assert.Equal({"customers.name", "customers.city", "orders.amount"}, GlobalVars.RunInfo.View.ReportFields.Select(Function(f) f.Value()).ToArray())
    End Sub

    ' A person opens the Edit Percent Bucket dialog on a bucket and closes it without Update or Remove: the fields stay as they were.
    <Fact>
    Public Sub ClosingThePercentBucketEditorWithoutAnActionAddsNoBucket()
        Main.lstReportFields.Items.Clear() ' the window is shared: the list as a new view has it
        Main.lstReportFields.Items.Add("@PB SUM(amount) As Share")
        Using closing As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler closing.Tick, Sub() Windows.Forms.Application.OpenForms.OfType(Of CustomFunctionInput)().FirstOrDefault(Function(x) x.Visible)?.Close()
            CallMain("EditPBField", "SUM(amount) As Share")
        End Using

        Assert.Equal({"@PB SUM(amount) As Share"}, Main.lstReportFields.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray())
    End Sub

    ' A person drops a cube's Dimensions node onto the empty Measures list, which adds nothing, then a measure of another cube.
    <Fact>
    Public Sub AMeasureIsTakenAfterADropOntoTheMeasuresThatAddedNothing()
        Main.TLMeasures.Nodes.Clear() ' the window is shared: the list as a new view has it
        Dim cube = Function(name As String)
                       Dim tree As New DevExpress.XtraTreeList.TreeList()
                       tree.Columns.Add().Visible = True
                       Dim root = tree.AppendNode({name}, -1)
                       tree.AppendNode({"Dimensions"}, root.Id)
                       Return tree.AppendNode({"Sales"}, tree.AppendNode({"Measures"}, root.Id).Id)
                   End Function
        Dim drop = Sub(node As DevExpress.XtraTreeList.Nodes.TreeListNode) CallMain("TLMeasures_DragDrop", Main.TLMeasures, New DragEventArgs(New DataObject(GetType(DevExpress.XtraTreeList.Nodes.TreeListNode).FullName, node), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Using closing As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True} ' a "Cannot mix cubes" box is closed
            AddHandler closing.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "MessageBoxForm")?.Close()
            drop(cube("CubeA").ParentNode.ParentNode.Nodes(0))
            drop(cube("CubeB"))
        End Using

        Assert.Equal("CubeB", GlobalVars.RunInfo.ReturnView().MDXCube)
        Assert.Equal(1, Main.TLMeasures.Nodes.Count)
    End Sub

    ''' The editors the focused row of a Filter, Sort, Group And Sum list shows over its cells, once its last row is clicked.
    Private Function CellEditors(list As DevExpress.XtraTreeList.TreeList) As List(Of DevExpress.XtraEditors.BaseEdit)
        MakeWindows(list)
        list.FocusedNode = list.Nodes(list.Nodes.Count - 1)
        System.Windows.Forms.Application.DoEvents()
        Return list.Controls.OfType(Of DevExpress.XtraEditors.BaseEdit)().ToList()
    End Function

    ' A person types or picks the group field, the summed fields and their functions and the sort in the lists' cells,
    ' and adds the second summary row with the row's + button.
    <Fact>
    Public Sub TheGroupSumAndSortListsCellsTakeWhatAPersonPicks()
        BuildView()
        CallMain("ResetTLGroup", False) : CallMain("ResetTLSummary", False) : CallMain("ResetTLSort", False)
        Assert.StartsWith("<select field>  None", CType(Main.TLGrouping, System.Windows.Forms.TreeView).Nodes(0).Text)
        CellEditors(Main.TLGrouping)(0).Text = "customers.city"
        Dim summary = CellEditors(Main.TLSummary)
        summary(0).Text = "orders.amount" : summary(1).Text = "Sum"
        Dim plus = CType(summary(3), DevExpress.XtraEditors.ButtonEdit)
        plus.PerformClick(plus.Properties.Buttons.First(Function(b) b.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.OK))
        summary = CellEditors(Main.TLSummary)
        summary(0).Text = "orders.amount" : summary(1).Text = "Max"
        Dim sort = CellEditors(Main.TLSorting)
        sort(0).Text = "customers.city" : sort(1).Text = "DESC"
        GlobalVars.RunInfo.View.CSSorting = False ' Client Side Sorting unticked: the database sorts

        CallMain("StartPrep", Connection())

        Assert.StartsWith("SELECT customers.city,SUM(orders.amount),MAX(orders.amount) FROM orders orders,customers customers  WHERE  orders.customer_id = customers.id Group By customers.city", GlobalVars.SearchStringSummary)
        Assert.EndsWith("WHERE  orders.customer_id = customers.id Order By  customers.city DESC", Connection().Query.Trim())
    End Sub

    ' A person moves the first of two sort rows right: it has no row before it to go under, so the sort order stays.
    <Fact>
    Public Sub MovingTheFirstSortRowRightKeepsTheSortOrder()
        BuildView()
        CallMain("ResetTLSort", False)
        Dim sort = CellEditors(Main.TLSorting)
        sort(0).Text = "customers.city" : sort(1).Text = "DESC"
        Dim row = sort.OfType(Of DevExpress.XtraEditors.ButtonEdit)().Last()
        row.PerformClick(row.Properties.Buttons.First(Function(b) b.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Plus))
        sort = CellEditors(Main.TLSorting)
        sort(0).Text = "customers.name" : sort(1).Text = "ASC"
        Main.TLSorting.FocusedNode = Main.TLSorting.Nodes(0)
        System.Windows.Forms.Application.DoEvents()
        row = Main.TLSorting.Controls.OfType(Of DevExpress.XtraEditors.ButtonEdit)().Last()

        row.PerformClick(row.Properties.Buttons.First(Function(b) b.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Down))

        GlobalVars.RunInfo.View.CSSorting = False ' Client Side Sorting unticked: the database sorts
        CallMain("StartPrep", Connection())
        Assert.EndsWith("Order By  customers.city DESC, customers.name ASC", Connection().Query.Trim())
    End Sub

    ' The filter row's editors follow their cells when the list widens (a person hides the Tables and Fields panel
    ' to make room), so the value box is wide enough to type in.
    <Fact>
    Public Sub TheFilterRowsEditorsWidenWithTheList()
        CallMain("ResetTLFilter", False)
        Main.nbiFSGS.Links(0).PerformClick() ' a person opens the Filter, Sort, Group And Sum page
        Dim value = CellEditors(Main.TLFilter)(2)
        Dim narrow = value.Width, list = Main.TLFilter.Width

        Main.Width += 400
        Dim wide = value.Width, widened = Main.TLFilter.Width
        Main.Width -= 400 ' the window is shared

        Assert.True(wide > narrow + 50, $"value box {narrow} px wide in a {list} px list, {wide} px in a {widened} px one")
    End Sub

    ' A person picks the field and operator and types the value of two filter rows, the second added with the row's + button.
    <Fact>
    Public Sub TheFilterListsCellsTakeWhatAPersonPicks()
        BuildView()
        CallMain("ResetTLFilter", False)
        Dim filter = CellEditors(Main.TLFilter)
        filter(0).Text = "customers.city" : filter(2).Text = "Berlin"
        Dim plus = CType(filter(4), DevExpress.XtraEditors.ButtonEdit)
        plus.PerformClick(plus.Properties.Buttons.First(Function(b) b.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Plus))
        filter = CellEditors(Main.TLFilter)
        filter(0).Text = "orders.amount" : filter(1).Text = "Greater than" : filter(2).Text = "5"

        CallMain("StartPrep", Connection())

        Assert.EndsWith("WHERE  (customers.city = 'Berlin' And  orders.amount > 5) AND orders.customer_id = customers.id", Connection().Query.Trim())
    End Sub

    ' A person indents the second filter row under the first with its row's indent button, then clicks it and removes it with its - button.
    <Fact>
    Public Sub RemovingAnIndentedFilterRowTakesItsConditionOutOfTheStatement()
        BuildView()
        CallMain("ResetTLFilter", False)
        Dim filter = CellEditors(Main.TLFilter)
        filter(0).Text = "customers.city" : filter(2).Text = "Berlin"
        Dim row = Function() Main.TLFilter.Controls.OfType(Of DevExpress.XtraEditors.ButtonEdit)().Last()
        Dim press = Sub(kind As DevExpress.XtraEditors.Controls.ButtonPredefines) row().PerformClick(row().Properties.Buttons.First(Function(b) b.Kind = kind))
        press(DevExpress.XtraEditors.Controls.ButtonPredefines.Plus)
        filter = CellEditors(Main.TLFilter)
        filter(0).Text = "orders.amount" : filter(1).Text = "Greater than" : filter(2).Text = "5"
        press(DevExpress.XtraEditors.Controls.ButtonPredefines.MoveUp)
        Main.TLFilter.FocusedNode = Main.TLFilter.Nodes(0).Nodes(0) ' a person clicks the indented row
        System.Windows.Forms.Application.DoEvents()
        press(DevExpress.XtraEditors.Controls.ButtonPredefines.Minus)

        CallMain("StartPrep", Connection())

        Assert.Contains("customers.city = 'Berlin'", Connection().Query)
        Assert.DoesNotContain("amount >", Connection().Query)
    End Sub

    ' A person indents three filter rows under the city's and turns off the first, which has a row of its own indented
    ' under it: the two others still filter inside the city's group, whose brackets match.
    <Fact>
    Public Sub AFilterGroupWhoseFirstRowIsOffKeepsItsOpeningBracket()
        BuildView()
        CallMain("ResetTLFilter", False)
        Dim city = Main.TLFilter.Nodes(0)
        city.SetValue(0, "customers.city") : city.SetValue(2, "Berlin")
        Dim off = Main.TLFilter.AppendNode(New Object() {"customers.name", "Equals", "Bob", "And", Nothing, False}, city)
        Main.TLFilter.AppendNode(New Object() {"customers.name", "Equals", "Di", "And", Nothing, True}, off)
        Main.TLFilter.AppendNode(New Object() {"orders.amount", "Greater than", "5", "And", Nothing, True}, city)
        Main.TLFilter.AppendNode(New Object() {"customers.name", "Equals", "Ada", "And", Nothing, True}, city)

        CallMain("StartPrep", Connection())

        Assert.EndsWith("WHERE  ((customers.city = 'Berlin' And  ( orders.amount > 5 And  customers.name = 'Ada'))) AND orders.customer_id = customers.id", Connection().Query.Trim())
    End Sub

    ' A person filters on a name with an apostrophe in it: the statement keeps it, doubled.
    <Fact>
    Public Sub AFilterValueWithAnApostropheKeepsIt()
        BuildView()
        CallMain("ResetTLFilter", False)
        Dim filter = CellEditors(Main.TLFilter)
        filter(0).Text = "customers.name" : filter(2).Text = "O'Neil"

        CallMain("StartPrep", Connection())

        Assert.Contains("customers.name = 'O''Neil'", Connection().Query)
    End Sub

    ' A web reports user named O'Brien runs an advanced query on @WRUSERNAME: the statement has the name, its apostrophe doubled.
    <Fact>
    Public Sub AWebReportsUserNameWithAnApostropheKeepsIt()
        GlobalVars.WRUserName = "O'Brien"
        Main.SearchType = "Advanced"
        Main.AdvancedSearchString = "SELECT name FROM customers WHERE name <> @WRUSERNAME"
        Try
            CallMain("StartPrep", Connection())
        Finally
            GlobalVars.WRUserName = "" : Main.SearchType = Nothing : Main.AdvancedSearchString = Nothing
        End Try

        Assert.Equal("SELECT name FROM customers WHERE name <> 'O''Brien'", Connection().Query.Trim())
    End Sub

    ' An old view's contains filter opens as a contains filter.
    <Fact>
    Public Sub ALegacyContainsFilterOpensAsContains()
        BuildView()
        Main.TLFilter.Nodes.Clear()
        Main.ReadLegacyFilterItem("customers.name LIKE '%d%'")

        CallMain("StartPrep", Connection())

        Assert.Contains("customers.name LIKE '%d%'", Connection().Query)
    End Sub

    ' A person picks a parameter of the view as a filter's value in the menu the value box's + button opens.
    <Fact>
    Public Sub TheFilterValuesPlusButtonOffersTheViewsParameters()
        BuildView()
        GlobalVars.RunInfo.View.Parameters.Add(New ViewParameter With {.Name = "?City?"})
        CallMain("ResetTLFilter", False)
        Dim value = CType(CellEditors(Main.TLFilter)(2), DevExpress.XtraEditors.ButtonEdit)
        value.PerformClick(value.Properties.Buttons(0))
        Main.TLFilterMenu.HidePopup()
        Dim parameters = Main.TLFilterMenu.ItemLinks.Select(Function(l) l.Item).OfType(Of DevExpress.XtraBars.BarSubItem)().Single(Function(s) s.ItemLinks.Any(Function(l) l.Item.Caption = "?City?"))
        parameters.ItemLinks.First(Function(l) l.Item.Caption = "?City?").Item.PerformClick()
        Assert.Equal("?City?", Main.TLFilter.Nodes(0).GetValue(2))
    End Sub

    ' A person saves a parameter of the view to a library whose file cannot be read: a message tells them it was not saved.
    <Fact>
    Public Sub SavingAParameterToAnUnreadableLibraryTellsThePerson()
        GlobalVars.VDMSettings.DefaultParametersDirectory = configHome
        File.WriteAllText(Path.Combine(configHome, "parameter-library.json"), "{")
        GlobalVars.RunInfo.View.Parameters.Add(New ViewParameter With {.Name = "?City?"})
        Main.ViewParameterListbox.Items.Clear()
        Main.ViewParameterListbox.Items.Add("City")
        Main.ViewParameterListbox.SelectedIndex = 0
        Dim caption As String = Nothing
        Using closing As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler closing.Tick, Sub()
                                         Dim box = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "MessageBoxForm")
                                         If box Is Nothing Then Return
                                         closing.Stop()
                                         caption = box.Text
                                         box.Close()
                                     End Sub
            CallMain("AddSelectedViewParameterToParameterLibrary")
        End Using
        Assert.Equal("Parameter Library", caption)
    End Sub

    ' Validate Master Desk List with a master desk list among the view's filters: a CF file the
    ' database lacks is reported, a list of CF files it has passes.
    <Fact>
    Public Sub ValidatingTheMasterDeskListChecksItsCFFilesAgainstTheDatabase()
        Using cmd = Connection().DConnection.Connection.CreateCommand()
            cmd.CommandText = "CREATE TABLE CFDESK (id INT)" : cmd.ExecuteNonQuery()
        End Using
        Dim list = Path.Combine(configHome, "desks.txt")
        Main.TLFilter.AppendNode(New Object() {"VDMMASTERDESK.MasterDeskList", "Equals", "&VDMList&" & list, "And", Nothing, True}, Nothing)
        Dim validate = Function(lines As String())
                           File.WriteAllLines(list, lines)
                           Dim caption As String = Nothing
                           Using closing As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                               AddHandler closing.Tick, Sub()
                                                            Dim box = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "MessageBoxForm")
                                                            If box Is Nothing Then Return
                                                            closing.Stop()
                                                            caption = box.Text
                                                            box.Close()
                                                        End Sub
                               CallMain("ValidateMasterDeskListToolStripMenuItem_Click", Main, EventArgs.Empty)
                           End Using
                           Return caption
                       End Function
        Assert.Equal("Missing CF", validate({"CFDESK", "CFGONE"}))
        Assert.Equal("Success", validate({"CFDESK"}))
    End Sub

    ' A view of views pass with a DATEDIFF formula field among its fields: the days go into the
    ' formula's own new column, and the column at the field's position keeps its dates.
    <Fact>
    Public Sub AViewOfViewsDateDiffFormulaFillsItsOwnColumn()
        GlobalVars.VDMSettings.DefaultFormulasDirectoryRaw = Path.Combine(configHome, "Formulas") & "/"
        Directory.CreateDirectory(Path.Combine(configHome, "Formulas", "vdm_viewrun"))
        File.WriteAllText(Path.Combine(configHome, "Formulas", "vdm_viewrun", "Days"), "@VDM.Days!!COMPUTE!!DATEDIFF(DAY,start,end)!!System.Int32")
        Dim table As New DataTable()
        table.Columns.Add("start", GetType(Date))
        table.Columns.Add("end", GetType(Date))
        table.Rows.Add(#1/1/2026#, #1/4/2026#)
        GlobalVars.FormulaReportFields = New ArrayList From {"start", "@VDM.Days", "end"}
        Try
            ClientSideFormulas.ProcessVDMFormulas("VoV", table)
        Finally
            GlobalVars.FormulaReportFields = New ArrayList()
        End Try

        Assert.Equal({#1/1/2026#, #1/4/2026#, 3}, table.Rows(0).ItemArray)
    End Sub

    ' A summary view added to a view of views whose summed field is not among its tables' fields:
    ' its panel still gets the list of the fields that are found.
    <Fact>
    Public Sub ASummaryViewSummingAMissingFieldStillGetsItsFieldListInTheViewOfViews()
        BuildView()
        Dim view = GlobalVars.RunInfo.View
        CallMain("ResetTLGroup", True)
        CallMain("ResetTLSummary", True)
        Main.TLGrouping.Nodes(0).SetValue(0, "customers.city")
        Main.TLSummary.Nodes(0).SetValue(0, "orders.total")
        Main.TLSummary.Nodes(0).SetValue(1, "Sum")
        Main.TLGrouping.ExportToXml(view.GroupInfo)
        Main.TLSummary.ExportToXml(view.SummaryInfo)
        view.ViewName = "SummaryOfMissing"
        view.VoVViewSettings.Type = "Summary"
        Try
            Main.CreateVoVView(view)
            Dim list = Main.PanelVoVs.Controls("SummaryOfMissing").Controls.OfType(Of Global.ListBox)().Single()
            Assert.Equal({"city"}, list.ItemCollection.Cast(Of VDMField)().Select(Function(f) f.FieldName).ToArray())
        Finally
            Main.PanelVoVs.Controls("SummaryOfMissing").Dispose()
        End Try
    End Sub

    ''' Runs the built view grouped by city with the sum of the amounts (and another function of
    ''' them when given), until its summary is bound.
    Private Sub RunView(Optional otherFunction As String = "")
        CallMain("ResetTLGroup", True)
        CallMain("ResetTLSummary", True)
        Main.TLGrouping.Nodes(0).SetValue(0, "customers.city")
        Main.TLSummary.Nodes(0).SetValue(0, "orders.amount")
        Main.TLSummary.Nodes(0).SetValue(1, "Sum")
        If otherFunction <> "" Then Main.TLSummary.AppendNode(New Object() {"orders.amount", otherFunction}, Nothing)
        Main.SearchVDMView()
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do While (GlobalVars.AppConnections.SearchInProgress OrElse Not Main.btnSearch.Enabled OrElse Not GlobalVars.DataSearchedBindSummary) AndAlso DateTime.Now < deadline
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub RunningAViewBringsItsRowsAndTheSummaryTotalsOfTheDatabase()
        BuildView()
        RunView()

        Assert.Equal(12, GlobalVars.AppConnections.BindingTable.Rows.Count)
        Assert.Equal(12, CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).RowCount)
        Dim totals = Main.SummaryBindingTable.AsEnumerable().ToDictionary(Function(r) CStr(r(0)), Function(r) CDec(r(1)))
        Assert.Equal(New Dictionary(Of String, Decimal) From {{"Berlin", 46.25D}, {"Paris", 25D}, {"Rome", 109D}}, totals)
    End Sub

    ' Client-side grouping of the run's rows, where the first summary field is a summary formula
    ' (no column in the rows): the sum after it is still grouped by city.
    <Fact>
    Public Sub ClientSideGroupingSumsTheFieldAfterASummaryFormula()
        BuildView()
        RunView()
        CallMain("ResetTLSummary", False)
        Main.TLSummary.Nodes(0).SetValue(0, "@VDM.Margin")
        Main.TLSummary.Nodes(0).SetValue(1, "")
        Main.TLSummary.AppendNode(New Object() {"orders.amount", "Sum"}, Nothing)
        Main.CreateGroupStatement()
        Main.CreateSummaryStatement()

        Dim totals = ClientSideGrouping.GroupBy().AsEnumerable().ToDictionary(Function(r) CStr(r(0)), Function(r) CDec(r(1)))
        Assert.Equal(New Dictionary(Of String, Decimal) From {{"Berlin", 46.25D}, {"Paris", 25D}, {"Rome", 109D}}, totals)
    End Sub

    ' The Totals page holds each summed and averaged column of the run's details.
    <Fact>
    Public Sub ARunPutsTheTotalsOfItsSummaryFieldsOnTheTotalsPage()
        BuildView()
        RunView("Avg")

        Dim totals = CType(Main.dvgSumDetail.DataSource, DataTable).AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray))
        Assert.Equal({"amount SUM " & 180.25D.ToString("C"), "amount AVG " & (180.25D / 12).ToString("C")}, totals)
        Assert.Equal("Totals *", Main.NavPageTotals.Caption)
    End Sub

    ' A master job that MCP hands to the desktop is followed through the queue: get_master_job_run reads its executions.
    <Fact>
    Public Sub AMasterJobRunHandedToTheDesktopIsObservedToItsEnd()
        Dim view = Path.Combine(configHome, "Views", "MCP", "Cities.vdm")
        VdmMcpQueryViewStore.Save(Path.GetDirectoryName(view), "RunDB", "SELECT city, COUNT(*) AS n FROM customers GROUP BY city", "Cities.vdm", "2026.11.10.0")
        Dim job As New SchedulerJob With {.Name = Path.Combine(configHome, "Cities.vdmj")}
        job.Views.Add(New SchedulerView With {.View = view, .Enabled = True})
        job.Views(0).Executions.Add(New SchedulerExecution With {.JobName = "Run", .View = view, .ConnectionProfileName = "RunDB"})
        job.Save()
        Dim master = Path.Combine(configHome, "Cities.vdmmj")
        File.WriteAllText(master, "!!MasterJobs!!" & job.Name & vbCrLf)
        Dim hash = Function(file As String) BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(IO.File.ReadAllBytes(file))).Replace("-", "")
        Dim plan As New VdmMcpMasterJobRunPlan With {.MasterPath = master, .MasterRevision = hash(master), .ConnectionIds = {"RunDB"}, .ExecutionCount = 1}
        plan.Jobs.Add(New KeyValuePair(Of String, String)(job.Name, hash(job.Name)))
        For Each file In {master, job.Name, view}
            plan.Files(file) = hash(file)
        Next
        GlobalVars.ViewChangesMade = False ' the desktop's view saved (a test before may have changed it): MCP may hand it the run

        Main.StartMcpMasterJob(plan, Sub() Return)
        Dim run As Object = Nothing
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
            run = Main.GetMcpJobRun(plan.RunId, 0, 50)
        Loop While run.status <> "completed" AndAlso DateTime.Now < deadline

        Assert.Equal("completed", run.status)
        Assert.Equal("Run", run.executions(0).execution_name)
    End Sub

    ' A scheduled execution exports the run's details as CSV with the separator its job names.
    <Fact>
    Public Sub AnExecutionExportsTheDetailsAsCsvAndTextWithTheirSeparators()
        BuildView()
        RunView()
        Dim execution As New SchedulerExecution With {.JobName = "Semicolons"}
        execution.Details.Enabled = True : execution.Details.FileName = "orders" : execution.Details.ExportLocation = configHome
        execution.Details.CSV.Enabled = True : execution.Details.CSV.Options.Separator = ";"
        execution.Details.Text.Enabled = True : execution.Details.Text.Options.Separator = "|"
        GlobalVars.RunInfo.SchedulerJob = New ASQueueJob With {.Job = execution}

        GetType(SchedulerExecution).GetMethod("ExportDetail", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(execution, Nothing)

        Assert.Equal("""Ada"";""Berlin"";""10.50""", File.ReadLines(execution.Details.CSV.FName).ElementAt(1))
        Assert.Equal("Ada|Berlin|10.50", File.ReadLines(execution.Details.Text.FName).ElementAt(1))
    End Sub

    ' The SQL the report-builder chat applies is what the next search runs, not the view's standard query.
    <Fact>
    Public Sub SqlAppliedFromTheReportBuilderChatIsWhatTheViewRuns()
        BuildView()
        Dim applied = CType(CallMain("ApplyReportBuilderSqlToAdvancedQueryAsync", "SELECT name FROM customers WHERE city = 'Berlin'"), Task)
        Do Until applied.IsCompleted
            System.Windows.Forms.Application.DoEvents()
        Loop
        Main.SearchVDMView()
        Do While GlobalVars.AppConnections.SearchInProgress OrElse Not Main.btnSearch.Enabled
            System.Windows.Forms.Application.DoEvents()
        Loop

        Assert.Equal({"Ada", "Cy"}, GlobalVars.AppConnections.BindingTable.AsEnumerable().Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub ASavedViewOpensWithTheSameTablesFieldsLinksAndSql()
        BuildView()
        Main.txtSQLAdvancedDetails.Text = "SELECT name FROM customers"
        GlobalVars.CQVFileName = Path.Combine(configHome, "Orders.vdm")

        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
        Main.txtSQLAdvancedDetails.Text = ""
        Dim opened = CustomView.LoadView(GlobalVars.CQVFileName, False)

        Assert.Equal({"customers", "orders"}, opened.ReportTables.Select(Function(t) t.TableName))
        Assert.Equal({"customers.name", "customers.city", "orders.amount"}, opened.ReportFields.Select(Function(f) f.Table & "." & f.Field))
        Dim link = opened.ReportTables.SelectMany(Function(t) t.Links).Single()
        Assert.Equal("orders.customer_id=customers.id", link.SourceTable & "." & link.SourceField & "=" & link.DestinationTable & "." & link.DestinationField)
        Assert.Equal("SELECT name FROM customers", Main.txtSQLAdvancedDetails.Text.Trim())
        Assert.True(Main.NavPageAdvQuery.Contains(Main.txtSQLAdvancedDetails), "the SQL editor stands on the Adv Query page")
    End Sub

    ' A view saved encrypted that fails to open under another company's ID leaves its file free, so it is
    ' saved encrypted again, and it opens under its own company's ID.
    <Fact>
    Public Sub AnEncryptedViewThatFailsToOpenUnderAnotherCompanyIsSavedAgain()
        Dim view = Path.Combine(configHome, "Orders.vdm")
        File.WriteAllLines(view, {"VDM View", "!!Version!!2026.11.10.0", "!!Table!!customers"})
        Dim encrypted = Path.ChangeExtension(view, ".vdme")
        Dim crypt As New FileEncrypt()
        crypt.Encrypt(view, encrypted, crypt.CreateKey("ACME"), crypt.CreateIV("ACME"))
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() crypt.DecryptFile(encrypted, crypt.CreateKey("OTHER"), crypt.CreateIV("OTHER")))
        crypt.Encrypt(view, encrypted, crypt.CreateKey("ACME"), crypt.CreateIV("ACME"))
        Assert.Equal(File.ReadAllLines(view), crypt.DecryptFile(encrypted, crypt.CreateKey("ACME"), crypt.CreateIV("ACME")).Cast(Of String)())
    End Sub

    ' A scheduler job opens its view without the window (LoadView's ASForm): the advanced query, client-side grouping
    ' and sorting, expandable groups and numeric nulls the view was saved with come with it, whatever the window shows.
    <Fact>
    Public Sub AViewOpenedForASchedulerJobKeepsTheOptionsItWasSavedWith()
        Dim boxes = {Main.chkClientSideGrouping, Main.chkClientSideSorting, Main.chkExpandableExcelGroups, Main.chkReplaceNumericNulls}
        Dim shown = boxes.Select(Function(b) b.Checked).ToArray()
        Try
            BuildView()
            GlobalVars.RunInfo.View.UseAdvancedQuery = True
            Main.chkClientSideGrouping.Checked = False : Main.chkClientSideSorting.Checked = False
            Main.chkExpandableExcelGroups.Checked = True : Main.chkReplaceNumericNulls.Checked = False
            GlobalVars.CQVFileName = Path.Combine(configHome, "Scheduled.vdm")
            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
            Main.chkReplaceNumericNulls.Checked = True

            Dim opened = CustomView.LoadView(GlobalVars.CQVFileName, False, True)

            Assert.Equal({True, False, False, True, False}, {opened.UseAdvancedQuery, opened.CSGrouping, opened.CSSorting, opened.ExpandableGroups, opened.ReplaceNumericNulls})
        Finally
            For i = 0 To boxes.Length - 1 : boxes(i).Checked = shown(i) : Next ' the window is shared
        End Try
    End Sub

    ' The view's notes open as they were saved, however often the view is saved and opened again.
    <Fact>
    Public Sub TheNotesOfASavedViewOpenAsTheyWereTyped()
        BuildView()
        Main.TxtNotes.Text = "Check the totals"
        GlobalVars.CQVFileName = Path.Combine(configHome, "Orders.vdm")

        For Each round In {1, 2}
            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
            Main.TxtNotes.Text = ""
            GlobalVars.RunInfo.View = CustomView.LoadView(GlobalVars.CQVFileName, False)
        Next

        Assert.Equal("Check the totals", Main.TxtNotes.Text)
    End Sub

    ' A view's finished-report chat prompt that holds an HTML line break opens as it was saved.
    <Fact>
    Public Sub AChatPromptWithAnHtmlBreakOpensAsItWasSaved()
        BuildView()
        GlobalVars.RunInfo.View.FRViewerBridgitSettings.Prompt = "Totals first<br/>then the details."
        GlobalVars.CQVFileName = Path.Combine(configHome, "Orders.vdm")

        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
        Dim opened = CustomView.LoadView(GlobalVars.CQVFileName, False)

        Assert.Equal("Totals first<br/>then the details.", opened.FRViewerBridgitSettings.Prompt)
    End Sub

    ' Database > Load All Connections: a table added to the connection's favourites, shown with Show Favorite DBTables
    ' and removed again. With no favourite left the connection's node lists all its tables, as it does in one-connection mode.
    <Fact>
    Public Sub RemovingTheLastFavouriteTableListsTheConnectionsTablesAgain()
        GlobalVars.VDMSettings.FavoriteTablesDirectoryRaw = configHome & "/"
        GlobalVars.VDMSettings.MultipleDatabase = True
        GlobalVars.QuickLogon = True ' as Load All Connections leaves it (PopulateTVTables): tables listed without their fields
        Dim rightClickOn = Sub(node As DevExpress.XtraTreeList.Nodes.TreeListNode)
                               Main.tvFiles.FocusedNode = node
                               Main.tvFiles.Selection.Set(node)
                               GetType(VDMMain).GetField("NodeClicked", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Main, node)
                           End Sub
        Dim tables = Function(node As DevExpress.XtraTreeList.Nodes.TreeListNode) node.Nodes.Select(Function(n) CStr(n.GetValue(0))).ToList()
        Try
            Main.tvFiles.Nodes.Clear()
            Dim connection = Main.tvFiles.AppendNode(New Object() {"RunDB"}, Nothing)
            rightClickOn(connection) : CallMain("BtnConnect_ItemClick", Nothing, Nothing)
            rightClickOn(connection.Nodes.First(Function(n) CStr(n.GetValue(0)) = "orders")) : CallMain("BtnAddFavorite_ItemClick", Nothing, Nothing)
            rightClickOn(connection) : CallMain("BtnShowFavoriteDBTables_ItemClick", Nothing, Nothing)
            Assert.Equal({"orders"}, tables(connection))

            rightClickOn(connection.Nodes(0)) : CallMain("BtnRemoveFromFavorites_ItemClick", Nothing, Nothing)

            Assert.Equal("", File.ReadAllText(Path.Combine(configHome, "RunDB_FAVORITES")))
            Assert.Contains("customers", tables(connection))
            Assert.Contains("orders", tables(connection))
        Finally
            GlobalVars.VDMSettings.MultipleDatabase = False
            GlobalVars.QuickLogon = False
            GlobalVars.UseFavoriteTables = False
            Main.tvFiles.Nodes.Clear()
        End Try
    End Sub

    ' Database > Data Warehouse: the connection picked from the saved SQL Server profiles and the table typed beside it
    ' are the view's, kept in its file and shown again when it is opened.
    <Fact>
    Public Sub TheDataWarehouseConnectionAndTableSetOnTheRibbonAreKeptInTheViewFile()
        GlobalVars.AvailableSQLConnections = New List(Of String) From {"Warehouse"}
        Main.ResetForm()
        BuildView()
        Dim connection = CType(OnRibbon(Main.EditItemDataWarehouseDetailsConnection), ToolStripComboBox)
        connection.DroppedDown = True
        connection.SelectedItem = "Warehouse"
        connection.DroppedDown = False
        OnRibbon(Main.EditItemDatawarehouseDetailsTable).Text = "dw_orders"
        Dim file = Path.Combine(configHome, "Orders.vdm")
        GlobalVars.CQVFileName = file

        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
        Main.ResetForm()
        Dim opened = CustomView.LoadView(file, False)

        Assert.Contains("!!DataWarehouseDetailsConnection!!Warehouse" & vbCrLf & "!!DataWarehouseDetailsTable!!dw_orders", IO.File.ReadAllText(file))
        Assert.Equal("Warehouse dw_orders", opened.DataWarehouseDetailsConnection & " " & opened.DataWarehouseDetailsTable)
        Assert.Equal("Warehouse", OnRibbon(Main.EditItemDataWarehouseDetailsConnection).Text)
        ' The Data Warehouse tick and the summary's connection and table stand on the same page.
        Assert.Equal({"Database", "Database", "Database", "Database"}, {Main.EditItemDataWarehouseDetailsConnection, Main.ChkDataWarehouseDetails, Main.EditItemDatawarehouseSummaryConnection, Main.EditItemDatawarehouseSummaryTable}.Select(AddressOf PageOf))
    End Sub

    ' After a run with Transpose Detail ticked, the details page's drop-down switches the grid between the
    ' transposed and the plain table; a view saved with data opens again with its rows.
    <Fact>
    Public Sub ATransposedRunShowsEitherTableAndAViewSavedWithDataOpensWithItsRows()
        MakeWindows(Main.NavPageDetails) ' the window shown: its native windows made from the window down to the Details page
        BuildView()
        Main.ChkTransposeDetail.Checked = True
        RunView()
        Dim grid = CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        Assert.Equal({Main.NavPageDetails, Main.NavPageDetails}, {Main.CmbTransposedDetails.Parent, Main.dvgReportResults.Parent})
        Main.nbiDetails.Links(0).PerformClick() ' a person opens the Details page: the drop-down shows on it, in the window
        Assert.True(OnScreen(Main).Contains(OnScreen(Main.NavPageDetails)) AndAlso OnScreen(Main.NavPageDetails).Contains(OnScreen(Main.CmbTransposedDetails)), OnScreen(Main.CmbTransposedDetails).ToString() & " not on the page at " & OnScreen(Main.NavPageDetails).ToString())
        Main.CmbTransposedDetails.SelectedIndex = 1
        Assert.Equal({"city", "amount"}, Enumerable.Range(0, grid.RowCount).Select(Function(r) CStr(grid.GetRowCellValue(r, "name"))))
        Main.CmbTransposedDetails.SelectedIndex = 0
        Assert.Equal(12, grid.RowCount)

        GlobalVars.CQVFileName = Path.Combine(configHome, "Orders.vdm")
        GlobalVars.SaveViewWithData = True
        CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
        GlobalVars.SaveViewWithData = False
        Using closer As New System.Windows.Forms.Timer With {.Interval = 500, .Enabled = True} ' a failed open shows its error in a message box
            AddHandler closer.Tick, Sub() System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
            Assert.Equal(12, CustomView.LoadView(GlobalVars.CQVFileName, False).SavedDetailData.Rows.Count)
        End Using
    End Sub

    ' On the Linking page, a row of the table grid that a person only clicked is no edit under way: a click on the
    ' other table's box selects that table (GLControlAction reads the grid's EditingValue for a pending alias edit).
    ' The boxes stand below the page's legend, which covered their captions.
    <Fact>
    Public Sub AClickOnALinkingTableBoxSelectsItAfterARowOfTheTableGridWasClicked()
        BuildView()
        Dim view = GlobalVars.RunInfo.View
        Main.BeginLinkingTableBulkLoad()
        view.ReportTables.ForEach(Sub(t) Main.CreateTable(view, t.TableAlias, False))
        Main.EndLinkingTableBulkLoad(view, False)
        Main.nbiLinking.Links(0).PerformClick() ' a person opens the Linking page: the customers box's caption shows below the legend
        Dim customersCaption = Main.PanelLinking.Controls("customers").Controls.OfType(Of CustomLabel)().Single()
        MakeWindows(customersCaption)
        Dim page = OnScreen(Main.NavPageLinking), legend = OnScreen(Main.pnlLinkingLegend), boxes = OnScreen(Main.SplitContainerControl12), caption = OnScreen(customersCaption)
        Assert.True(OnScreen(Main).Contains(page) AndAlso page.Contains(legend) AndAlso page.Contains(caption) AndAlso legend.Bottom <= boxes.Top, $"caption {caption}, legend {legend}, boxes {boxes}, page {page}")
        Dim click = Sub(name As String) CallMain("GLControlAction", Main.PanelLinking.Controls(name), New MouseEventArgs(MouseButtons.Left, 1, 100, 58, 0))
        click("orders")
        Dim row = Main.PropertyGridTable.SelectedGridItem ' a person clicks the Width row of the orders table
        Do While row.Parent IsNot Nothing : row = row.Parent : Loop
        Do While row.GridItems.Count > 0 : row = row.GridItems.Cast(Of GridItem)().FirstOrDefault(Function(r) r.Label = "Width" OrElse r.GridItems.Count > 0) : Loop
        row.Select()
        click("customers")
        Assert.Equal("customers", CType(Main.PropertyGridTable.SelectedObject, VDMTable).TableAlias)
        Assert.Equal({"customers", "orders"}, view.ReportTables.Select(Function(t) t.TableAlias))
    End Sub

    ' A link drawn between tables of two connections records each linked field under its table's name less the schema
    ' prefix: "sales.salesorders" of schema "sales" is "salesorders" (every "sales" was cut out, leaving "orders").
    <Fact>
    Public Sub ALinkedFieldOfAMultiDatabaseViewKeepsItsWholeTableName()
        Dim view = GlobalVars.RunInfo.View
        view.ReportTables.Add(New VDMTable With {.TableName = "sales.salesorders", .TablePrefix = "sales", .TableAlias = "salesorders", .Connection = "RunDB"})
        view.ReportTables.Add(New VDMTable With {.TableName = "customers", .TableAlias = "customers", .Connection = "OtherDB"})
        view.ReportFields.Add(New ReportField With {.Table = "salesorders", .Field = "customer_id", .Type = "Data Field", .Connection = "RunDB"})
        view.ReportFields.Add(New ReportField With {.Table = "customers", .Field = "id", .Type = "Data Field", .Connection = "OtherDB"})
        Dim fieldOf = Function(table As String, field As String) As Control ' a field in its table's box, as the Linking page holds it
                          Dim box As New Panel With {.Name = table}, list As New Panel With {.Name = table & "-Fields"}, label As New Label With {.Name = field}
                          list.Controls.Add(label) : box.Controls.Add(list)
                          Return label
                      End Function
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        GetType(VDMMain).GetField("StartControl", flags).SetValue(Main, fieldOf("salesorders", "customer_id"))
        GetType(VDMMain).GetField("EndControl", flags).SetValue(Main, fieldOf("customers", "id"))
        GlobalVars.VDMSettings.MultipleDatabase = True
        Try
            CallMain("VDMJoinEqual")
        Finally
            GlobalVars.VDMSettings.MultipleDatabase = False
        End Try
        Assert.Equal({"salesorders.customer_id", "customers.id"}, view.MDSLinkedFields.Select(Function(f) f.Table & "." & f.Field))
    End Sub

    ' Remove Table on a linked table's box also takes out of VDMSourceTables a table whose only link pointed at it
    ' (orders stayed there with no links when customers, which links to cities, was removed).
    <Fact>
    Public Sub RemovingALinkedTableLeavesNoTableWithoutLinksInTheSourceTables()
        BuildView()
        Dim view = GlobalVars.RunInfo.View
        view.ReportTables.Add(New VDMTable With {.TableName = "cities", .TableAlias = "cities", .Connection = "RunDB"})
        view.ReportTables(0).Links.Add(New VDMTableLink With {.SourceTable = "customers", .SourceField = "city", .DestinationTable = "cities", .DestinationField = "name", .Type = "Implicit"})
        view.VDMSourceTables.Add(view.ReportTables(0))
        Main.BeginLinkingTableBulkLoad()
        view.ReportTables.ForEach(Sub(t) Main.CreateTable(view, t.TableAlias, False))
        Main.EndLinkingTableBulkLoad(view, False)
        GetType(VDMMain).GetField("ControlName", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Main, Main.PanelLinking.Controls("customers")) ' as a right click on its box sets it
        CallMain("RemoveControl")
        Assert.Equal({"orders", "cities"}, view.ReportTables.Select(Function(t) t.TableAlias))
        Assert.Empty(view.VDMSourceTables)
    End Sub

    ' Add Table on the Linking page puts the chosen table in the view's tables with its box, so a person can link it
    ' (it went to VDMSourceTables alone: no box, and with no link of its own the SQL took its FROM from that table).
    <Fact>
    Public Sub AddTableOnTheLinkingPageGivesTheTableABoxToLink()
        BuildView()
        GlobalVars.AppConnections.OpenedByOpenConnection = True : GlobalVars.VDMSettings.MultipleDatabase = False ' as Open Connection leaves it
        Main.PrepareToPopulateTablesAndFields() ' the tables tree loads, and with it the tables the dialog lists
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do While Not Connection().TableList.Contains("cities") AndAlso DateTime.Now < deadline : Application.DoEvents() : Threading.Thread.Sleep(20) : Loop
        Main.nbiLinking.Links(0).PerformClick()
        Dim pick As New Timer With {.Interval = 100} ' a person picks cities in the dialog and clicks its Add Table
        AddHandler pick.Tick, Sub()
                                  Dim dialog = Application.OpenForms.OfType(Of AddTable)().FirstOrDefault(Function(f) f.Visible)
                                  If dialog Is Nothing Then Return
                                  pick.Stop()
                                  dialog.lstTables.SelectedItem = "cities"
                                  dialog.btnAddTable.PerformClick()
                                  dialog.Close()
                              End Sub
        pick.Start()
        CallMain("BtnAddTable_Click", Main.btnAddTable, EventArgs.Empty)
        deadline = DateTime.Now.AddSeconds(30)
        Do While Main.PanelLinking.Controls("cities") Is Nothing AndAlso DateTime.Now < deadline : Application.DoEvents() : Threading.Thread.Sleep(20) : Loop
        Assert.Equal({"customers", "orders", "cities"}, GlobalVars.RunInfo.View.ReportTables.Select(Function(t) t.TableAlias))
        Assert.Equal({"name", "country"}, Main.PanelLinking.Controls("cities").Controls("cities-Fields").Controls.Cast(Of Control)().Select(Function(c) c.Text))
    End Sub

    ' A view whose tables have no saved places opens with each table's box in a slot of its own on the Linking page
    ' (each table counted all the others of the view, so every box took the same slot).
    <Fact>
    Public Sub TablesWithNoSavedPlacesOpenInBoxesClearOfEachOther()
        BuildView()
        Dim view = GlobalVars.RunInfo.View
        view.ReportTables.Add(New VDMTable With {.TableName = "cities", .TableAlias = "cities", .Connection = "RunDB"})
        Main.ClearLinkingTableControls()
        Main.BeginLinkingTableBulkLoad()
        view.ReportTables.ForEach(Sub(t) Main.CreateTable(view, t.TableAlias, False))
        Main.EndLinkingTableBulkLoad(view, False)
        Dim places = view.ReportTables.Select(Function(t) Main.PanelLinking.Controls(t.TableAlias).Location).ToList()
        Assert.Equal(3, places.Distinct().Count())
    End Sub

    ' A view of views of two saved views, customers' names and orders' amounts, saved to its .vdmv.
    Private Function SavedViewOfViews(fileName As String, unionAll As Boolean) As ViewInfo
        Dim vov As New ViewInfo With {.ViewName = Path.Combine(configHome, fileName), .VoVOption = "BuildDataSet"}
        vov.VoVSettings.UnionAll = unionAll
        For Each field In {"customers.name", "orders.amount"}
            GlobalVars.RunInfo.View = New ViewInfo
            Dim table = field.Split("."c)(0)
            GlobalVars.RunInfo.View.ReportTables.Add(New VDMTable With {.TableName = table, .TableAlias = table, .Connection = "RunDB"})
            GlobalVars.RunInfo.View.ReportFields.Add(New ReportField With {.Table = table, .Field = field.Split("."c)(1), .Type = "Data Field", .Connection = "RunDB"})
            GlobalVars.CQVFileName = Path.Combine(configHome, table & ".vdm")
            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, True)
            vov.VoVJobs.Add(CustomView.LoadView(GlobalVars.CQVFileName, False)) ' as Add VoV View loads it
            vov.VoVJobs.Last().VoVSummaryType = "Details" ' as Save gives it from the view's VoV type
        Next
        CustomView.SaveVoVQuery(vov, True)
        Return vov
    End Function

    ' A view of views of two saved views, opened from its .vdmv and run from the ribbon's Run: picking each
    ' view in CmbVoVViews shows that view's rows (its fields never reach lstReportFields, the search gate's list).
    <Fact>
    Public Sub AViewOfViewsOpenedAndRunShowsTheRowsOfEachOfItsViews()
        Dim vov = SavedViewOfViews("Both.vdmv", False)

        Main.OpenView(vov.ViewName, False)
        Main.btnSearch.PerformClick()
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do While (GlobalVars.AppConnections.SearchInProgress OrElse Not Main.btnSearch.Enabled OrElse Main.CmbVoVViews.Properties.Items.Count < 2) AndAlso DateTime.Now < deadline
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop

        Dim grid = CType(Main.dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
        Main.CmbVoVViews.SelectedIndex = 0
        Assert.Equal({"Ada", "Bob", "Cy", "Di"}, Enumerable.Range(0, grid.RowCount).Select(Function(r) CStr(grid.GetRowCellValue(r, "name"))))
        Main.CmbVoVViews.SelectedIndex = 1
        Assert.Equal(12, grid.RowCount)
    End Sub

    ' The same view of views with Union All ticked: its hits count the rows of each of its views once.
    <Fact>
    Public Sub AViewOfViewsRunWithUnionAllCountsEachViewsRowsOnce()
        Dim vov = SavedViewOfViews("Union.vdmv", True)

        Main.OpenView(vov.ViewName, False)
        Main.tssRowCount.Caption = "" ' a run before may have left its hits
        Main.btnSearch.PerformClick()
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do While (GlobalVars.AppConnections.SearchInProgress OrElse Not Main.btnSearch.Enabled OrElse Not Main.tssRowCount.Caption.StartsWith("Total Hits")) AndAlso DateTime.Now < deadline
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop

        Assert.StartsWith("Total Hits: 4/12 ", Main.tssRowCount.Caption)
    End Sub

    ' Picking a view in CmbVoVViews of a view of views whose view's file name holds a dot brings that view's settings to the form.
    <Fact>
    Public Sub PickingAViewOfViewsViewWithADotInItsNameShowsThatView()
        GlobalVars.RunInfo.VoV = New ViewInfo With {.VoVOption = "BuildDataSet"}
        Main.CmbVoVViews.Properties.Items.Clear()
        For Each name In {"north.customers", "south.orders"}
            GlobalVars.RunInfo.VoV.VoVJobs.Add(New ViewInfo With {.ViewName = Path.Combine(configHome, name & ".vdm"), .VDMNotes = name & " notes", .VoVSummaryType = "Details"})
            Main.CmbVoVViews.Properties.Items.Add(GlobalVars.RunInfo.VoV.VoVJobs.Last().ViewName & "_Details") ' as a run lists each view
        Next

        Main.CmbVoVViews.SelectedIndex = 1

        Assert.Equal("south.orders notes", Main.TxtNotes.Text)
    End Sub

    ' Back on the Details page after picking the second view of a view of views in CmbVoVViews, the pick stays (the
    ' page picked the first view again whenever no text was highlighted in the box).
    <Fact>
    Public Sub AViewOfViewsViewPickedStaysOnReturningToTheDetailsPage()
        GlobalVars.RunInfo.IsVoV = True
        GlobalVars.RunInfo.VoV = New ViewInfo With {.VoVOption = "BuildDataSet"}
        Main.CmbVoVViews.Properties.Items.Clear()
        For Each name In {"north", "south"}
            GlobalVars.RunInfo.VoV.VoVJobs.Add(New ViewInfo With {.ViewName = Path.Combine(configHome, name & ".vdm"), .VoVSummaryType = "Details"})
            Main.CmbVoVViews.Properties.Items.Add(GlobalVars.RunInfo.VoV.VoVJobs.Last().ViewName & "_Details")
        Next
        Main.CmbVoVViews.SelectedIndex = 1

        Main.nbiSummary.Links(0).PerformClick()
        Main.nbiDetails.Links(0).PerformClick()

        Assert.Equal(1, Main.CmbVoVViews.SelectedIndex)
    End Sub

    ' Reset with a view of views' data set holding two related tables (the parent can't go while its relation holds it)
    ' ends with the data set empty (the loop spun on the parent table for ever).
    <Fact>
    Public Sub ResetEndsWithRelatedTablesInTheViewOfViewsDataSet()
        GlobalVars.dsVoV = New DataSet
        Dim parent = GlobalVars.dsVoV.Tables.Add("north_Details"), child = GlobalVars.dsVoV.Tables.Add("north_Summary")
        parent.Columns.Add("id", GetType(Integer)) : child.Columns.Add("id", GetType(Integer))
        GlobalVars.dsVoV.Relations.Add(parent.Columns(0), child.Columns(0))

        Main.ResetForm()

        Assert.Equal(0, GlobalVars.dsVoV.Tables.Count)
    End Sub

    ' A person leaves the View Of Views page: its builder is cleared for the next view of views. On the page the view's
    ' grid and the view of views' own grid both lie clear of the other controls of their panel (the VoV grid lay under the rest),
    ' and the panels of two added views lie inside the canvas, clear of its buttons, of each other and of the page's other
    ' panels (the canvas was 100 high under its two buttons, and the 200-high panels lay outside it).
    <Fact>
    Public Sub LeavingTheViewOfViewsPageClearsItsBuilder()
        GlobalVars.CQVFileName = "" : GlobalVars.ViewChangesMade = False ' no view open (a test before may have left one): no prompt to close it
        Main.NavigationFrameMain.SelectedPage = Main.NavPageDetails ' the page entered afresh: no panels of a test before
        Main.NavigationFrameMain.SelectedPage = Main.NavPageViewOfViews
        For Each grid As Control In {Main.PropertyGridView, Main.PropertyGridVoV}
            Dim covering = Main.PnlVoVGrids.Controls.Cast(Of Control)().Where(Function(c) c IsNot grid AndAlso c.Bounds.IntersectsWith(grid.Bounds))
            Assert.True(grid.Height > 0 AndAlso Not covering.Any(), $"{grid.Name} {grid.Bounds} under {String.Join(", ", covering.Select(Function(c) c.Name & " " & c.Bounds.ToString()))}")
        Next
        CallMain("RefreshCurrentDpiScale") ' the view panels' scale, as the window's load sets it
        Main.CreateVoVView(New ViewInfo With {.ViewName = "A.vdm"}) : Main.CreateVoVView(New ViewInfo With {.ViewName = "B.vdm"}) ' as Add VoV View draws each picked view
        For Each panel In {Main.PanelVoVs.Controls("A.vdm"), Main.PanelVoVs.Controls("B.vdm")}
            Dim covering = Main.PanelVoVs.Controls.Cast(Of Control)().Where(Function(c) c IsNot panel AndAlso c.Bounds.IntersectsWith(panel.Bounds)).Concat(Main.NavPageViewOfViews.Controls.Cast(Of Control)().Where(Function(c) c IsNot Main.PanelVoVs AndAlso c.Bounds.IntersectsWith(Main.PanelVoVs.Bounds)))
            Assert.True(Main.PanelVoVs.ClientRectangle.Contains(panel.Bounds) AndAlso panel.Height > 0 AndAlso Not covering.Any(), $"{panel.Name} {panel.Bounds} in {Main.PanelVoVs.ClientRectangle} under {String.Join(", ", covering.Select(Function(c) c.Name & " " & c.Bounds.ToString()))}")
        Next
        GlobalVars.CurrentVoVBuilder.VoVJobs.Add(New ViewInfo)
        Main.NavigationFrameMain.SelectedPage = Main.NavPageDetails
        Assert.Empty(GlobalVars.CurrentVoVBuilder.VoVJobs)
    End Sub

    ' On the Details page, Show Find Panel puts a box above the grid and Show Auto Filter a row with a box over each
    ' column; what is typed in them keeps the rows that hold it, in what the view reads back, and Clear Filter brings all back.
    ' The criteria typed in the Filter Editor and OKed leave the rows that fit them.
    <Fact>
    Public Sub TheGridOptionsFilterCommandsFilterTheRowsTheViewReads()
        BuildView()
        RunView()
        Main.nbiDetails.Links(0).PerformClick()
        Dim grid = Main.dvgReportResults, view = CType(grid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        Dim rows = Function() Enumerable.Range(0, view.DataRowCount).Select(Function(r) view.GetRowCellValue(r, "name") & " " & view.GetRowCellValue(r, "city")).Distinct()
        Dim before = Main.NavPageDetails.Controls.Cast(Of Control)().ToList()

        CallMain("BtnShowFindPanel_ItemClick", Nothing, Nothing)
        Dim findBox = Main.NavPageDetails.Controls.Cast(Of Control)().Except(before).OfType(Of TextBox)().Single()
        Assert.Equal(grid.Top, findBox.Bottom)
        findBox.Text = "ada"
        Assert.Equal({"Ada Berlin"}, rows())
        Assert.Equal(3, view.DataRowCount)
        CallMain("BtnHideFindPanel_ItemClick", Nothing, Nothing)
        Assert.Equal(12, view.DataRowCount)

        CallMain("BtnShowAutoFilter_ItemClick", Nothing, Nothing)
        Dim filterRow = Main.NavPageDetails.Controls.Cast(Of Control)().Except(before).Single(Function(c) c.Controls.Count = 3)
        Assert.Equal(grid.Top, filterRow.Bottom)
        filterRow.Controls(1).Text = "Berlin" ' the box over the city column
        Assert.Equal({"Ada Berlin", "Cy Berlin"}, rows())
        Assert.Equal(6, view.DataRowCount)
        CallMain("BtnClearFilter_ItemClick", Nothing, Nothing)
        Assert.Equal(12, view.DataRowCount)
        Assert.Equal("", filterRow.Controls(1).Text)
        CallMain("BtnHideAutoFilter_ItemClick", Nothing, Nothing)
        Using typing As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler typing.Tick, Sub()
                                        Dim editor = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Controls.ContainsKey("Criteria"))
                                        If editor Is Nothing Then Return
                                        typing.Stop()
                                        editor.Controls("Criteria").Text = "[amount] > 10"
                                        editor.AcceptButton.PerformClick()
                                    End Sub
            CallMain("BtnShowFilterEditor_ItemClick", Nothing, Nothing)
        End Using
        Assert.Equal({10.5D, 12D, 20D, 100D}, Enumerable.Range(0, view.DataRowCount).Select(Function(r) CDec(view.GetRowCellValue(r, "amount"))).OrderBy(Function(a) a))
    End Sub

    ' After a run, a click on a cell of the Summary grid's SUM column selects that column (not the one a Details click
    ' left), so Grid Options > Best Fit Column sizes it alone.
    <Fact>
    Public Sub AClickOnTheSummaryGridSelectsItsColumnForBestFitColumn()
        BuildView()
        RunView()
        Main.nbiDetails.Links(0).PerformClick()
        Main.dvgReportResults.CurrentCell = Main.dvgReportResults.Rows(1).Cells(0)
        CallMain("DvgReportResults_MouseClick", Main.dvgReportResults, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Main.nbiSummary.Links(0).PerformClick()
        Dim grid = Main.dvgSummary, view = CType(grid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        grid.CurrentCell = grid.Rows(1).Cells(1)
        CallMain("DvgSummary_Click", grid, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim widths = view.Columns.Cast(Of DevExpress.XtraGrid.Columns.GridColumn)().Select(Function(c) c.Width).ToList()

        CallMain("BtnBestFitColumn_ItemClick", Nothing, Nothing)

        Assert.Equal(widths(0), view.Columns(0).Width)
        Assert.NotEqual(widths(1), view.Columns(1).Width)
    End Sub

    ' On the Details page a person right-clicks a city in another row than the focused one and picks Equals: the
    ' filter takes that city, not the focused row's cell.
    <Fact>
    Public Sub EqualsAfterARightClickFiltersOnTheClickedCell()
        BuildView()
        RunView()
        CallMain("ResetTLFilter", False)
        Main.nbiDetails.Links(0).PerformClick()
        Dim grid = Main.dvgReportResults, view = CType(grid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        MakeWindows(grid)
        grid.CurrentCell = grid.Rows(0).Cells(0)
        Dim city = grid.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Name = "city").Index
        Dim row = Enumerable.Range(1, view.DataRowCount - 1).First(Function(r) CStr(view.GetRowCellValue(r, "city")) <> CStr(view.GetRowCellValue(0, "city")))
        Dim cell = grid.GetCellDisplayRectangle(city, row, False)
        CallMain("DvgReportResults_MouseClick", grid, New MouseEventArgs(MouseButtons.Right, 1, cell.X + 2, cell.Y + 2, 0))

        CallMain("AddEqualSpeedFilterToolStripMenuItem_Click", Nothing, Nothing)

        Dim added = Main.TLFilter.Nodes.LastNode
        Assert.Equal({"customers.city", "Equals", CStr(view.GetRowCellValue(row, "city"))}, {CStr(added.GetValue(0)), CStr(added.GetValue(1)), CStr(added.GetValue(2))})
    End Sub

    ' On the Pivot page a person right-clicks a total of the amounts and picks Pivot AVG: the totals show the averages.
    <Fact>
    Public Sub PivotAvgAfterARightClickOnATotalShowsTheAverages()
        BuildView()
        RunView()
        Main.nbiPivot.Links(0).PerformClick()
        MakeWindows(Main.pvtDetails)
        Main.pvtDetails.Fields("city").Area = DevExpress.XtraPivotGrid.PivotArea.RowArea
        Main.pvtDetails.Fields("amount").Area = DevExpress.XtraPivotGrid.PivotArea.DataArea
        Main.pvtDetails.RefreshData()
        Dim cell = Main.pvtDetails.GetCellDisplayRectangle(1, 0, False)
        CallMain("pvtDetails_MouseDown", Main.pvtDetails, New MouseEventArgs(MouseButtons.Right, 1, cell.X + 2, cell.Y + 2, 0))

        CallMain("BtnPivotAVG_ItemClick", Nothing, Nothing)

        Dim shown = Main.pvtDetails.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value & " " & Math.Round(CDec(r.Cells(1).Value), 2)).ToList()
        Assert.Equal({"Berlin 7.71", "Paris 8.33", "Rome 36.33", "Grand Total 15.02"}, shown)
    End Sub

    ' Send To Pivot with a row group whose field the results don't hold, then the city: the city still groups the rows.
    <Fact>
    Public Sub SendToPivotPlacesTheRowGroupsAfterOneWithNoField()
        BuildView()
        RunView()
        Main.TLRowGroups.Nodes.Clear()
        Main.TLRowGroups.AppendNode(New Object() {"region", "[customers].[region]"}, Nothing)
        Main.TLRowGroups.AppendNode(New Object() {"city", "[customers].[city]"}, Nothing)
        Try
            CallMain("BtnSendToPivotTab_Click", Nothing, Nothing)

            Assert.Equal(DevExpress.XtraPivotGrid.PivotArea.RowArea, Main.pvtDetails.Fields("city").Area)
        Finally
            Main.TLRowGroups.Nodes.Clear()
        End Try
    End Sub

    ' On the Pivot page a person opens Edit Fields: a format button or Remove Field pressed before a field is picked does
    ' nothing, and a summary mode picked from its list for the amount field is what the field shows.
    <Fact>
    Public Sub EditFieldsAppliesTheSummaryModePickedFromItsList()
        BuildView()
        RunView()
        Main.nbiPivot.Links(0).PerformClick()
        CallMain("BtnEditFields_ItemClick", Nothing, Nothing)
        Dim forms = GetType(VDMMain).Assembly.GetType("My.MyProject").GetProperty("Forms", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).GetValue(Nothing)
        Dim edit = CType(forms.GetType().GetProperty("EditPivotFields").GetValue(forms), EditPivotFields)
        Try
            System.Windows.Forms.Application.DoEvents() ' Shown fills the list of fields
            edit.btnFieldOptionCurrency1.PerformClick()
            edit.btnRemoveField.PerformClick()

            edit.lstFields.SelectedItem = "amount"
            edit.cmbSummaryMode.SelectedItem = "Percent of the Grand Total"

            Assert.Equal(DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfGrandTotal, Main.pvtDetails.Fields("amount").SummaryDisplayType)
        Finally
            edit.Close()
        End Try
    End Sub

    ' A row whose first cell is empty still becomes a column, and the other rows are kept.
    <Fact>
    Public Sub ARowWithAnEmptyFirstCellIsTransposedWithTheOthers()
        Dim result As New DataTable()
        result.Columns.Add("name")
        result.Columns.Add("city")
        result.Rows.Add("Ada", "Berlin")
        result.Rows.Add("", "Paris")
        Dim transpose = GetType(VDMMain).Assembly.GetType("Transpose")
        Dim transposed = CType(transpose.GetMethod("TransposeDatatable").Invoke(Nothing, {result, False}), DataTable)
        Assert.Equal({"name", "Ada", "_1"}, transposed.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal({"Berlin", "Paris"}, {CStr(transposed.Rows(0)("Ada")), CStr(transposed.Rows(0)("_1"))})
    End Sub

    ''' A view of views' merge of its views' results by their group keys (ProcessViewOfViews.ProcessVoVDataSet), as its grid shows it.
    Private Shared Function Result(keys As Integer, ParamArray tables As DataTable()) As DataTable
        GlobalVars.RunInfo.VoV = New ViewInfo With {.VoVGroupLevel = keys}
        GlobalVars.dsVoV = New DataSet()
        For Each t In tables
            GlobalVars.dsVoV.Tables.Add(t)
        Next
        ProcessVoVDataSet()
        Return GlobalVars.AppConnections.BindingTableFiltered
    End Function

    ' Region 1 with quarter 23 and region 12 with quarter 3 are two groups: each keeps its own sales.
    <Fact>
    Public Sub TwoGroupKeysWhosePartsJoinToTheSameTextStayApart()
        Dim budget As New DataTable("budget")
        budget.Columns.Add("region", GetType(Integer)) : budget.Columns.Add("quarter", GetType(Integer)) : budget.Columns.Add("budget", GetType(Integer))
        budget.Rows.Add(1, 23, 10) : budget.Rows.Add(12, 3, 20)
        Dim sales As New DataTable("sales")
        sales.Columns.Add("region", GetType(Integer)) : sales.Columns.Add("quarter", GetType(Integer)) : sales.Columns.Add("sales", GetType(Integer))
        sales.Rows.Add(1, 23, 100) : sales.Rows.Add(12, 3, 200)

        Dim merged = Result(2, budget, sales)

        Assert.Equal({"1/23/10/100", "12/3/20/200"},
                     merged.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)))
    End Sub

    ' A view whose group column is empty on one row still merges: that row stays, and the others get the second view's values.
    <Fact>
    Public Sub AGroupKeyThatIsEmptyOnOneRowStillMerges()
        Dim budget As New DataTable("budget")
        budget.Columns.Add("region", GetType(Integer)) : budget.Columns.Add("budget", GetType(Integer))
        budget.Rows.Add(DBNull.Value, 5) : budget.Rows.Add(1, 10) : budget.Rows.Add(2, 20)
        Dim sales As New DataTable("sales")
        sales.Columns.Add("region", GetType(Integer)) : sales.Columns.Add("sales", GetType(Integer))
        sales.Rows.Add(1, 100) : sales.Rows.Add(2, 200)

        Dim merged = Result(1, budget, sales)

        Assert.Equal({"/5/", "1/10/100", "2/20/200"},
                     merged.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)))
    End Sub

End Class
