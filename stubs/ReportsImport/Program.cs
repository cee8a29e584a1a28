// Stands in for ReportsImport.exe (outside report import tool): /in:<report> /out:<layout.xml> writes the report's layout
// in the XML layout form, with its parameters, SQL data source and query data members; each subreport goes to a file
// of its own beside the layout, named by the subreport control's ReportSourceUrl.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;

namespace ReportsImport
{
    public static class Program
    {
        private const string Version = "25.2.3.0";

        public static int Main(string[] args)
        {
            string input = Option(args, "/in"), output = Option(args, "/out");
            if (input == null || output == null)
            {
                Console.Error.WriteLine("Usage: ReportsImport /in:<report> /out:<layout.xml>");
                return 1;
            }

            using (var report = new ReportDocument())
            {
                report.Load(input);
                Write(report, output);
                for (int i = 0; i < report.Subreports.Count; i++)
                {
                    Write(report.Subreports[i], Path.Combine(Path.GetDirectoryName(Path.GetFullPath(output)), SubreportFile(output, report.Subreports[i].Name)));
                }
            }

            Console.WriteLine("Layout written: " + output);
            return 0;
        }

        private static string Option(string[] args, string key) =>
            args.Select(a => a.Split(new[] { ':' }, 2)).Where(p => p.Length == 2 && p[0].Equals(key, StringComparison.OrdinalIgnoreCase)).Select(p => p[1]).LastOrDefault();

        private static string SubreportFile(string output, string name) => Path.GetFileNameWithoutExtension(output) + "." + name + ".repx";

        private static void Write(ReportDocument report, string output)
        {
            int refs = 1;
            string query = "selectQuery_" + report.Name;
            var root = new XElement("XtraReportsLayoutSerializer",
                new XAttribute("SerializerVersion", Version), new XAttribute("Ref", refs++),
                new XAttribute("ControlType", "DevExpress.XtraReports.UI.XtraReport, DevExpress.XtraReports.v25.2"),
                new XAttribute("Name", report.Name), new XAttribute("DataMember", query), new XAttribute("DataSource", "#Ref-0"),
                new XAttribute("PaperKind", report.PrintOptions.PaperSize.ToString().Replace("Paper", "")),
                new XAttribute("Landscape", report.PrintOptions.PaperOrientation == PaperOrientation.Landscape),
                new XAttribute("Margins", string.Join(", ", new[] { report.PrintOptions.PageMargins.leftMargin, report.PrintOptions.PageMargins.rightMargin, report.PrintOptions.PageMargins.topMargin, report.PrintOptions.PageMargins.bottomMargin }.Select(Units))));

            root.Add(Items("Parameters", report.ParameterFields.Select(p => new XElement("Item",
                new XAttribute("Ref", refs++), new XAttribute("Name", p.Name), new XAttribute("Description", p.PromptText ?? ""),
                new XAttribute("MultiValue", p.EnableAllowMultipleValue),
                new XAttribute("ValueInfo", string.Join("|", p.CurrentValues.OfType<ParameterDiscreteValue>().Select(v => Convert.ToString(v.Value, CultureInfo.InvariantCulture))))))));

            root.Add(Items("CalculatedFields", report.DataDefinition.FormulaFields.Select(f => new XElement("Item",
                new XAttribute("Ref", refs++), new XAttribute("Name", f.Name), new XAttribute("Expression", f.Text), new XAttribute("DataMember", query)))));

            root.Add(Items("Bands", report.ReportDefinition.Areas.Select(area => new XElement("Item",
                new XAttribute("Ref", refs++), new XAttribute("ControlType", area.Kind + "Band"), new XAttribute("Name", area.Name),
                new XAttribute("HeightF", Units(area.Sections.Sum(s => s.Height))),
                Items("Controls", area.Sections.SelectMany(s => s.ReportObjects).Select(o => Control(o, output, ref refs)))))));

            string sql = report.ReportClientDocument.RowsetController.GetSQLStatement(null, out _);
            string dataSource = "<SqlDataSource Name=\"sqlDataSource1\"><Connection Name=\"" + report.Name + "Connection\" FromAppConfig=\"true\" />"
                + "<Query Type=\"CustomSqlQuery\" Name=\"" + query + "\"><Sql>" + System.Security.SecurityElement.Escape(sql) + "</Sql></Query></SqlDataSource>";
            root.Add(new XElement("ComponentStorage", new XElement("Item1", new XAttribute("Ref", 0),
                new XAttribute("ObjectType", "DevExpress.DataAccess.Sql.SqlDataSource,DevExpress.DataAccess.v25.2"),
                new XAttribute("Name", "sqlDataSource1"), new XAttribute("Base64", Convert.ToBase64String(Encoding.UTF8.GetBytes(dataSource))))));
            root.Add(new XElement("ObjectStorage", new XElement("Item1", new XAttribute("Ref", refs++),
                new XAttribute("ObjectType", "DevExpress.XtraReports.Serialization.ObjectStorageInfo, DevExpress.XtraReports.v25.2"),
                new XAttribute("Content", "sqlDataSource1"), new XAttribute("Type", "DevExpress.DataAccess.Sql.SqlDataSource"))));

            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(output)));
            new XDocument(new XDeclaration("1.0", "utf-8", null), root).Save(output);
        }

        private static XElement Control(ReportObject o, string output, ref int refs)
        {
            string type = o is TextObject ? "XRLabel" : o is SubreportObject ? "XRSubreport" : o is LineObject ? "XRLine" : o is BoxObject ? "XRCrossBandBox"
                : (o as FieldObject)?.DataSource is SpecialVarFieldDefinition ? "XRPageInfo" : "XRLabel";
            var control = new XElement("Item", new XAttribute("ControlType", type), new XAttribute("Ref", refs++), new XAttribute("Name", o.Name),
                new XAttribute("LocationFloat", Units(o.Left) + ", " + Units(o.Top)), new XAttribute("SizeF", Units(o.Width) + ", " + Units(o.Height)));
            if (o is TextObject text)
            {
                control.Add(new XAttribute("Text", text.Text));
            }
            else if (o is FieldObject field)
            {
                control.Add(new XAttribute("DataSource", "#Ref-0"));
                control.Add(new XElement("ExpressionBindings", new XElement("Item1", new XAttribute("Ref", refs++),
                    new XAttribute("EventName", "BeforePrint"), new XAttribute("PropertyName", "Text"), new XAttribute("Expression", Expression(field.DataSource)))));
            }
            else if (o is SubreportObject subreport)
            {
                control.Add(new XAttribute("ReportSourceUrl", SubreportFile(output, subreport.SubreportName)));
            }

            return control;
        }

        private static string Expression(FieldDefinition field)
        {
            switch (field)
            {
                case DatabaseFieldDefinition db: return "[" + db.Name + "]";
                case FormulaFieldDefinition formula: return "[" + formula.Name + "]";
                case ParameterFieldDefinition parameter: return "?" + parameter.Name;
                case SummaryFieldDefinition summary: return "sum" + summary.Operation + "(" + Expression(summary.SummarizedField) + ")";
                case SpecialVarFieldDefinition special: return special.SpecialVarType.ToString();
                default: return field?.Name ?? "";
            }
        }

        private static XElement Items(string name, System.Collections.Generic.IEnumerable<XElement> items)
        {
            var list = new XElement(name);
            int n = 1;
            foreach (XElement item in items)
            {
                item.Name = "Item" + n++;
                list.Add(item);
            }

            return list;
        }

        /// <summary>Twips to hundredths of an inch.</summary>
        private static string Units(int twips) => (twips / 14.4).ToString("0.##", CultureInfo.InvariantCulture);
    }
}
