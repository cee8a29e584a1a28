/*
 * Checks a bridge program that reads a report file and writes what it finds as JSON: tables,
 * links, fields, parameters, subreports, the record filter in report filter syntax, an SQL query
 * and, when asked, a cleaned layout. Most tests start the program's entry point by reflection with
 * /in, /out and an optional /layoutOut and read the JSON back, while others call
 * CrystalReportExtractor.Extract directly. Reports come from a Reports folder beside the test
 * binaries, and files the tests write go to one new folder per run under the system temp path.
 */
using System;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using CrystalImportBridge_4_8;
using Xunit;

public class CrystalImportBridgeTests
{
    private static readonly string Reports = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports");
    /// <summary>
    /// Set once, so all tests in a run share one GUID folder; tests that write report files into it
    /// create it first.
    /// </summary>
    private static readonly string Temp = Path.Combine(Path.GetTempPath(), "CrystalImportBridgeTests", Guid.NewGuid().ToString("N"));

    // Runs the bridge's own entry point the way 003 starts it: /in: /out: [/layoutOut:].
    private static int Run(params string[] args) => (int)typeof(CrystalImportResult).Assembly.EntryPoint.Invoke(null, new object[] { args });

    /// <summary>
    /// Asserts exit code 0, then reads the JSON back with JavaScriptSerializer, which fills
    /// CrystalImportResult by matching property names; any extra arguments follow /in and /out.
    /// </summary>
    private static CrystalImportResult RunJob(string report, params string[] more)
    {
        string json = Path.Combine(Temp, report + ".json");
        Assert.Equal(0, Run(new[] { "/in:" + Path.Combine(Reports, report + ".rpt"), "/out:" + json }.Concat(more).ToArray()));
        return new JavaScriptSerializer().Deserialize<CrystalImportResult>(File.ReadAllText(json));
    }

    [Fact]
    public void ReportJob_WritesTablesLinksFieldsParametersAndSubreportAsJson()
    {
        CrystalImportResult result = RunJob("Orders");

        Assert.Equal(new[] { "Orders", "Customers" }, result.Tables.Select(t => t.TableAlias));
        CrystalLinkInfo link = Assert.Single(result.Links);
        // The link is read as one string, and its join type comes out as Left, not as the
        // LinkJoinType name LeftOuter.
        Assert.Equal("Orders.CustomerID Left Customers.CustomerID", link.SourceTable + "." + link.SourceField + " " + link.Type + " " + link.DestinationTable + "." + link.DestinationField);
        Assert.Contains(result.Fields, f => f.QualifiedName == "dbo.Customers.CompanyName");
        Assert.DoesNotContain(result.Fields, f => f.Field == "Phone");
        CrystalParameterInfo parameter = Assert.Single(result.Parameters);
        // The parameter name keeps its question marks, and its default values North and South are
        // joined with a comma.
        Assert.Equal("?Region? North,South", parameter.Name + " " + string.Join(",", parameter.DefaultValues.Select(v => v.Value)));
        CrystalSubreportInfo subreport = Assert.Single(result.SubReports);
        Assert.Equal("LinesSubreport crystal_rowset_controller", subreport.ControlName + " " + subreport.SqlQuerySource);
    }

    [Fact]
    public void RecordFilter_IsTurnedIntoReportFilterSyntax()
    {
        // The expected text shows the target form: table.field without braces, parameters as
        // ?Name?, a null test as IS NULL, and a date as a quoted year-month-day without leading
        // zeros.
        Assert.Equal(
            "Orders.Region = ?Region? and not Orders.ShippedDate IS NULL and Orders.OrderDate >= '2024-1-1' and (Orders.ShippedDate > Orders.OrderDate + 7)",
            CrystalReportExtractor.Extract(Path.Combine(Reports, "Orders.rpt")).AdvancedFiltering);

        // Its parameter tokens are the parameter list's template names: a space becomes "_", and
        // ?Min? stays apart from ?MinTotal?.
        CrystalImportResult weights = CrystalReportExtractor.Extract(Path.Combine(Reports, "Weights.rpt"));
        Assert.Equal("?Max_Weight? ?Min? ?MinTotal?", string.Join(" ", weights.Parameters.Select(p => p.Name)));
        Assert.Equal("Orders.Weight <= ?Max_Weight? and Orders.Weight >= ?Min? and Orders.Total >= ?MinTotal?", weights.AdvancedFiltering);
    }

    [Fact]
    public async System.Threading.Tasks.Task RecordFilter_WithANestedOrUnclosedIsnull_IsImportedAsWritten()
    {
        // One formula nests isnull and the other never closes its parenthesis; either must come
        // back with only its braces removed.
        foreach (string formula in new[] { "not isnull(isnull({Orders.Weight}))", "isnull({Orders.Weight}" })
        {
            string report = Path.Combine(Temp, "IsNull.rpt");
            Directory.CreateDirectory(Temp);
            // The report file is XML whose RecordSelection element holds the formula, and the same
            // path is rewritten on each pass of the loop.
            File.WriteAllText(report, new XElement("StandInReport", new XElement("RecordSelection", formula)).ToString());
            // Extraction runs on a pool thread, and WhenAny returns whichever task ends first, so
            // a hang fails the test after 20 seconds instead of blocking the run.
            var extract = System.Threading.Tasks.Task.Run(() => CrystalReportExtractor.Extract(report));
            Assert.Same(extract, await System.Threading.Tasks.Task.WhenAny(extract, System.Threading.Tasks.Task.Delay(20000)));
            Assert.Equal(formula.Replace("{", "").Replace("}", ""), (await extract).AdvancedFiltering);
        }
    }

    [Fact]
    public void Sql_WhenTheEngineGivesNone_IsBuiltFromFieldsAndLinks_OrTakenFromTheCommandTable()
    {
        // The query is built here: one column per field, aliased to its own name, then the FROM
        // table with its dbo schema and a LEFT JOIN for the left outer link.
        CrystalImportResult orders = CrystalReportExtractor.Extract(Path.Combine(Reports, "Orders.rpt"));
        Assert.Equal("generated_from_report_fields", orders.SqlQuerySource);
        Assert.Equal(string.Join(Environment.NewLine,
            "SELECT",
            "    [Orders].[OrderID] AS [OrderID],",
            "    [Orders].[Region] AS [Region],",
            "    [Orders].[OrderDate] AS [OrderDate],",
            "    [Orders].[ShippedDate] AS [ShippedDate],",
            "    [Orders].[Freight] AS [Freight],",
            "    [Customers].[CompanyName] AS [CompanyName]",
            "FROM [dbo].[Orders] AS [Orders]",
            "LEFT JOIN [dbo].[Customers] AS [Customers] ON [Orders].[CustomerID] = [Customers].[CustomerID]"), orders.SqlQueryString);

        CrystalImportResult customers = CrystalReportExtractor.Extract(Path.Combine(Reports, "Customers.rpt"));
        // A command table's text is taken as written, with crystal_command as its source.
        Assert.Equal("crystal_command: SELECT CompanyName, City FROM dbo.Customers WHERE Active = 1", customers.SqlQuerySource + ": " + customers.SqlQueryString);
    }

    [Fact]
    public void Sql_KeepsTheLeftTablesRows_WhenTheLinksDestinationIsTheFromTable()
    {
        // Customers has the most links, so it becomes the FROM table and Orders joins it from the link's source side.
        string report = Path.Combine(Temp, "Three.rpt");
        // Extract is called directly, so the folder must exist before the file is written.
        Directory.CreateDirectory(Temp);
        // Customers is in both links, and the other two tables are in one each. The left outer
        // link runs from Orders to Customers, so with Customers in FROM the join to Orders becomes
        // a RIGHT JOIN that keeps every Orders row. The location has no schema, so the table is
        // named without one.
        File.WriteAllText(report, "<StandInReport>" +
            "<Table name='Orders' location='Orders'><Field name='OrderID' type='Int32sField' /><Field name='CustomerID' type='Int32sField' /></Table>" +
            "<Table name='Customers' location='Customers'><Field name='CustomerID' type='Int32sField' /><Field name='RegionID' type='Int32sField' /></Table>" +
            "<Table name='Regions' location='Regions'><Field name='RegionID' type='Int32sField' /><Field name='Name' type='StringField' /></Table>" +
            "<Link source='Orders' destination='Customers' join='LeftOuter'><On sourceField='CustomerID' destinationField='CustomerID' /></Link>" +
            "<Link source='Customers' destination='Regions' join='Equal'><On sourceField='RegionID' destinationField='RegionID' /></Link>" +
            "<Area name='DetailArea1' kind='Detail'><Section name='DetailSection1' height='300'><FieldObject name='F1' field='{Orders.OrderID}' />" +
            "<FieldObject name='F2' field='{Regions.Name}' /></Section></Area></StandInReport>");
        Assert.Contains("RIGHT JOIN [Orders] AS [Orders] ON [Orders].[CustomerID] = [Customers].[CustomerID]", CrystalReportExtractor.Extract(report).SqlQueryString);
    }

    [Fact]
    public void LayoutJob_WritesTheImportedLayoutCleaned()
    {
        string layout = Path.Combine(Temp, "layout", "Orders.xml");
        CrystalImportResult result = RunJob("Orders", "/layoutOut:" + layout);

        // On failure, the bridge's LayoutImportError is shown as the assertion message.
        Assert.True(result.LayoutImportSucceeded, result.LayoutImportError);
        XElement root = XDocument.Load(layout).Root;
        // The ReportsImport program writes Parameters, ComponentStorage, DataSource and
        // ReportSourceUrl, and it names its query as DataMember; the cleaned layout keeps none of
        // these and points every DataMember at Details.
        Assert.Null(root.Element("Parameters"));
        Assert.Null(root.Element("ComponentStorage"));
        Assert.DoesNotContain(root.DescendantsAndSelf().Attributes(), a => a.Name == "DataSource" || a.Name == "ReportSourceUrl");
        Assert.All(root.DescendantsAndSelf().Attributes("DataMember"), a => Assert.Equal("Details", a.Value));
        // Exactly one ObjectStorage entry remains, typed as a DataSet rather than the
        // SqlDataSource that ReportsImport writes.
        XElement storage = Assert.Single(Assert.Single(root.Elements("ObjectStorage")).Elements());
        Assert.Equal("System.Data.DataSet", (string)storage.Attribute("Type"));
        // Each subreport's layout comes back inside the JSON, cleaned the same way.
        Assert.Contains("Name=\"Product1\"", result.SubReports[0].LayoutXml);
        Assert.DoesNotContain("ComponentStorage", result.SubReports[0].LayoutXml);
    }

    [Fact]
    public void LayoutJob_GivesASubreportWhoseNameHoldsAnothersItsOwnLayout()
    {
        // Lines is listed before LinesDetail, and the control DetailAgain shows LinesDetail again.
        CrystalImportResult result = RunJob("Pair", "/layoutOut:" + Path.Combine(Temp, "layout", "Pair.xml"));

        // ReportsImport names subreport files after the subreport, here Pair.Lines.repx and
        // Pair.LinesDetail.repx. Checking that each subreport got its own controls, Product1 for
        // Lines and Note1 for LinesDetail, would show the shorter name picking up the longer one's
        // file.
        Assert.Equal(new[] { "Lines Product1 LinesSubreport", "LinesDetail Note1 DetailAgain" },
            result.SubReports.Select(s => s.ReportName + " " + (s.LayoutXml.Contains("Name=\"Note1\"") ? "Note1" : "Product1") + " " + s.ControlName));
    }

    [Fact]
    public void MissingIn_GivesUsageMessageAndExitCode1()
    {
        // Console.Error is swapped for a StringWriter and restored in finally, so later tests
        // write to the real stream even when the assertion fails.
        TextWriter error = Console.Error;
        var captured = new StringWriter();
        Console.SetError(captured);
        try
        {
            Assert.Equal(1, Run("/out:" + Path.Combine(Temp, "none.json")));
        }
        finally
        {
            Console.SetError(error);
        }

        Assert.Contains("Missing required /in argument.", captured.ToString());
    }
}
