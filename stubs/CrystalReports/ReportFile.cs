// Stands in for the Crystal Reports engine's .rpt reader. The real .rpt format can't be had, so this stand-in reads a
// plain XML report file of its own making instead (root <StandInReport>; see the sample reports of the bridge's tests):
//   <Table name location qualifiedName> with <Field name type/> and an optional <Command>SQL</Command>
//   <Link source destination join="Equal|LeftOuter|RightOuter|FullOuter"> with <On sourceField destinationField/>
//   <Formula name type>text</Formula>, <Parameter name kind range multiple nulls optional prompt usage> with
//   <Default|Current value|start end description/> and <Attribute name value/>, <RecordSelection>, <Sql> (the statement
//   the engine saved, if any), <Group field sort/>, <PrintOptions paperSize orientation contentWidth contentHeight
//   margins="l,r,t,b"/>, <Area name kind> with <Section name height ...> holding report objects (TextObject, FieldObject,
//   LineObject, BoxObject, SubreportObject, ...), and <Subreport name> holding a whole report of the same shape.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using CrystalDecisions.ReportAppServer.ClientDoc;
using CrystalDecisions.ReportAppServer.DataDefModel;
using CrystalDecisions.ReportAppServer.ReportDefModel;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    /// <summary>
    /// Fills a ReportDocument from one XML tree in a fixed order that later lookups rely on: tables
    /// and their fields come first, so links, groups and field objects can find them by
    /// case-insensitive name, and formulas and parameters are read before the groups and sections
    /// that may refer to them. Each subreport is read recursively into its own ReportDocument.
    /// Field use counts are taken once everything else is read, and the client document, with a
    /// client table or command table per table and a raw join type per link, is attached last. An
    /// unknown table or field reference throws InvalidDataException.
    /// </summary>
    internal static class ReportFile
    {
        public static void Load(ReportDocument report, string fileName)
        {
            XElement root = XDocument.Load(fileName).Root;
            if (root == null || root.Name.LocalName != "StandInReport")
            {
                throw new InvalidDataException("'" + fileName + "' is not a report file of the Crystal Reports stand-in (root <StandInReport>).");
            }

            report.Name = Path.GetFileNameWithoutExtension(fileName);
            Read(report, root);
        }

        private static void Read(ReportDocument report, XElement root)
        {
            var client = new ClientDatabase();
            foreach (XElement e in root.Elements("Table"))
            {
                var table = new Table { Name = Attr(e, "name"), Location = Attr(e, "location") ?? Attr(e, "name") };
                foreach (XElement f in e.Elements("Field"))
                {
                    table.Fields.Add(new DatabaseFieldDefinition
                    {
                        Name = Attr(f, "name"),
                        TableName = table.Name,
                        FormulaName = "{" + table.Name + "." + Attr(f, "name") + "}",
                        ValueType = EnumOf<FieldValueType>(f, "type", FieldValueType.StringField)
                    });
                }

                report.Database.Tables.Add(table);
                string qualifiedName = Attr(e, "qualifiedName") ?? table.Location;
                XElement command = e.Element("Command");
                client.Tables.Add(command == null
                    ? new ClientTable { Name = table.Name, QualifiedName = qualifiedName }
                    : new ClientCommandTable { Name = table.Name, QualifiedName = qualifiedName, CommandText = command.Value.Trim() });
            }

            foreach (XElement e in root.Elements("Link"))
            {
                string join = Attr(e, "join") ?? "Equal";
                var link = new TableLink
                {
                    SourceTable = FindTable(report, Attr(e, "source")),
                    DestinationTable = FindTable(report, Attr(e, "destination")),
                    // The engine gives a full outer join as Equal; the client document keeps it as FullOuter.
                    JoinType = join == "FullOuter" ? LinkJoinType.Equal : (LinkJoinType)Enum.Parse(typeof(LinkJoinType), join)
                };
                foreach (XElement on in e.Elements("On"))
                {
                    link.SourceFields.Add(FindField(link.SourceTable, Attr(on, "sourceField")));
                    link.DestinationFields.Add(FindField(link.DestinationTable, Attr(on, "destinationField")));
                }

                report.Database.Links.Add(link);
                client.TableLinks.Add(new ClientTableLink { JoinType = (int)(CrTableJoinTypeEnum)Enum.Parse(typeof(CrTableJoinTypeEnum), join) });
            }

            foreach (XElement e in root.Elements("Formula"))
            {
                report.DataDefinition.FormulaFields.Add(new FormulaFieldDefinition
                {
                    Name = Attr(e, "name"),
                    FormulaName = "{@" + Attr(e, "name") + "}",
                    Text = e.Value.Trim(),
                    ValueType = EnumOf<FieldValueType>(e, "type", FieldValueType.StringField)
                });
            }

            foreach (XElement e in root.Elements("Parameter"))
            {
                ReadParameter(report, e);
            }

            report.DataDefinition.RecordSelectionFormulaRaw = root.Element("RecordSelection")?.Value.Trim() ?? "";

            foreach (XElement e in root.Elements("Group"))
            {
                FieldDefinition field = ResolveField(report, Attr(e, "field"));
                report.DataDefinition.Groups.Add(new Group { ConditionField = field });
                report.DataDefinition.SortFields.Add(new SortField { Field = field, SortDirection = EnumOf<SortDirection>(e, "sort", SortDirection.AscendingOrder) });
            }

            XElement print = root.Element("PrintOptions");
            if (print != null)
            {
                report.PrintOptions.PaperSize = EnumOf<PaperSize>(print, "paperSize", PaperSize.DefaultPaperSize);
                report.PrintOptions.PaperOrientation = EnumOf<PaperOrientation>(print, "orientation", PaperOrientation.Portrait);
                report.PrintOptions.PageContentWidth = Int(print, "contentWidth");
                report.PrintOptions.PageContentHeight = Int(print, "contentHeight");
                int[] m = (Attr(print, "margins") ?? "0,0,0,0").Split(',').Select(int.Parse).ToArray();
                report.PrintOptions.PageMargins = new PageMargins { leftMargin = m[0], rightMargin = m[1], topMargin = m[2], bottomMargin = m[3] };
            }

            foreach (XElement e in root.Elements("Area"))
            {
                var area = new Area { Name = Attr(e, "name"), Kind = EnumOf<AreaSectionKind>(e, "kind", AreaSectionKind.Detail) };
                foreach (XElement s in e.Elements("Section"))
                {
                    Section section = ReadSection(report, s);
                    area.Sections.Add(section);
                    report.ReportDefinition.Sections.Add(section);
                }

                report.ReportDefinition.Areas.Add(area);
            }

            foreach (XElement e in root.Elements("Subreport"))
            {
                var subreport = new ReportDocument { Name = Attr(e, "name") };
                Read(subreport, e);
                report.Subreports.Add(subreport);
            }

            CountFieldUse(report);
            report.ReportClientDocument = new ReportClientDocument(client, root.Element("Sql")?.Value.Trim());
        }

        private static void ReadParameter(ReportDocument report, XElement e)
        {
            var kind = EnumOf<ParameterValueKind>(e, "kind", ParameterValueKind.StringParameter);
            var definition = new ParameterFieldDefinition
            {
                Name = Attr(e, "name"),
                FormulaName = "{?" + Attr(e, "name") + "}",
                PromptText = Attr(e, "prompt") ?? "",
                ParameterValueKind = kind,
                DiscreteOrRangeKind = EnumOf<DiscreteOrRangeKind>(e, "range", DiscreteOrRangeKind.DiscreteValue),
                EnableAllowMultipleValue = Bool(e, "multiple"),
                EnableNullValue = Bool(e, "nulls"),
                IsOptionalPrompt = Bool(e, "optional"),
                DefaultValues = ReadValues(e.Elements("Default"), kind),
                CurrentValues = ReadValues(e.Elements("Current"), kind)
            };
            report.DataDefinition.ParameterFields.Add(definition);

            var field = new ParameterField
            {
                Name = definition.Name,
                PromptText = definition.PromptText,
                ReportParameterType = EnumOf<ParameterType>(e, "type", ParameterType.ReportParameter),
                ParameterValueType = kind,
                ParameterFieldUsage2 = (ParameterFieldUsage2)Int(e, "usage"),
                EnableAllowMultipleValue = definition.EnableAllowMultipleValue,
                DefaultValues = definition.DefaultValues,
                CurrentValues = definition.CurrentValues
            };
            foreach (XElement a in e.Elements("Attribute"))
            {
                field.Attributes[Attr(a, "name")] = Attr(a, "value");
            }

            report.ParameterFields.Add(field);
        }

        private static ParameterValues ReadValues(IEnumerable<XElement> elements, ParameterValueKind kind)
        {
            var values = new ParameterValues();
            foreach (XElement v in elements)
            {
                if (v.Attribute("start") != null || v.Attribute("end") != null)
                {
                    values.Add(new ParameterRangeValue { StartValue = Value(Attr(v, "start"), kind), EndValue = Value(Attr(v, "end"), kind), Description = Attr(v, "description") });
                }
                else
                {
                    values.Add(new ParameterDiscreteValue { Value = Value(Attr(v, "value"), kind), Description = Attr(v, "description") });
                }
            }

            return values;
        }

        private static object Value(string text, ParameterValueKind kind)
        {
            if (text == null) return null;
            switch (kind)
            {
                case ParameterValueKind.NumberParameter: return double.Parse(text, CultureInfo.InvariantCulture);
                case ParameterValueKind.CurrencyParameter: return decimal.Parse(text, CultureInfo.InvariantCulture);
                case ParameterValueKind.BooleanParameter: return bool.Parse(text);
                case ParameterValueKind.DateParameter:
                case ParameterValueKind.DateTimeParameter:
                case ParameterValueKind.TimeParameter: return DateTime.Parse(text, CultureInfo.InvariantCulture);
                default: return text;
            }
        }

        private static Section ReadSection(ReportDocument report, XElement s)
        {
            var section = new Section { Name = Attr(s, "name"), Height = Int(s, "height") };
            section.SectionFormat.EnableNewPageAfter = Bool(s, "newPageAfter");
            section.SectionFormat.EnableNewPageBefore = Bool(s, "newPageBefore");
            section.SectionFormat.EnableKeepTogether = Bool(s, "keepTogether");
            section.SectionFormat.EnableSuppress = Bool(s, "suppress");
            foreach (XElement o in s.Elements())
            {
                ReportObject item = ReadObject(report, o, section.Name);
                item.Name = Attr(o, "name");
                item.Kind = (ReportObjectKind)Enum.Parse(typeof(ReportObjectKind), o.Name.LocalName);
                item.Left = Int(o, "left");
                item.Top = Int(o, "top");
                item.Width = Int(o, "width");
                item.Height = Int(o, "height");
                item.ObjectFormat.EnableCanGrow = Bool(o, "canGrow");
                item.ObjectFormat.EnableSuppress = Bool(o, "suppress");
                item.ObjectFormat.HorizontalAlignment = EnumOf<Alignment>(o, "align", Alignment.LeftAlign);
                item.ObjectFormat.ISCRObject = new ClientObjectFormat
                {
                    HyperlinkType = Attr(o, "hyperlink") == null ? CrHyperlinkTypeEnum.crHyperlinkTypeUndefined : CrHyperlinkTypeEnum.crHyperlinkTypeURL,
                    HyperlinkText = Attr(o, "hyperlink")
                };
                LineStyle border = EnumOf<LineStyle>(o, "border", LineStyle.NoLine);
                item.Border.LeftLineStyle = item.Border.RightLineStyle = item.Border.TopLineStyle = item.Border.BottomLineStyle = border;
                item.Border.BorderColor = ColorOf(o, "borderColor", Color.Black);
                item.Border.BackgroundColor = ColorOf(o, "backColor", Color.Transparent);
                section.ReportObjects.Add(item);
            }

            return section;
        }

        private static ReportObject ReadObject(ReportDocument report, XElement o, string sectionName)
        {
            switch (o.Name.LocalName)
            {
                case "TextObject":
                    return new TextObject { Text = o.Value.Trim(), Color = ColorOf(o, "color", Color.Black), Font = FontOf(o) };
                case "FieldObject":
                    return new FieldObject { DataSource = ObjectField(report, o), Color = ColorOf(o, "color", Color.Black), Font = FontOf(o) };
                case "BlobFieldObject":
                    return new BlobFieldObject { DataSource = ResolveField(report, Attr(o, "field")) };
                case "SubreportObject":
                    return new SubreportObject { SubreportName = Attr(o, "subreport") };
                case "LineObject":
                    return Drawing(new LineObject { LineStyle = EnumOf<LineStyle>(o, "lineStyle", LineStyle.SingleLine), LineColor = ColorOf(o, "lineColor", Color.Black) }, o, sectionName);
                case "BoxObject":
                    return Drawing(new BoxObject { FillColor = ColorOf(o, "fillColor", Color.Transparent) }, o, sectionName);
                default:
                    return new ReportObject();
            }
        }

        private static DrawingObject Drawing(DrawingObject drawing, XElement o, string sectionName)
        {
            drawing.Bottom = Int(o, "bottom");
            drawing.EndSectionName = Attr(o, "endSection") ?? sectionName;
            drawing.LineThickness = o.Attribute("thickness") == null ? 20 : Int(o, "thickness");
            return drawing;
        }

        private static FieldDefinition ObjectField(ReportDocument report, XElement o)
        {
            if (o.Attribute("special") != null)
            {
                return new SpecialVarFieldDefinition { Name = Attr(o, "special"), FormulaName = Attr(o, "special"), SpecialVarType = EnumOf<SpecialVarType>(o, "special", SpecialVarType.PageNumber) };
            }

            FieldDefinition field = ResolveField(report, Attr(o, "field"));
            if (o.Attribute("summary") != null)
            {
                return new SummaryFieldDefinition { Name = Attr(o, "name"), FormulaName = Attr(o, "summary") + " of " + field.FormulaName, Operation = EnumOf<SummaryOperation>(o, "summary", SummaryOperation.Sum), SummarizedField = field, ValueType = field.ValueType };
            }

            if (o.Attribute("running") != null)
            {
                return new RunningTotalFieldDefinition
                {
                    Name = Attr(o, "name"), FormulaName = "{#" + Attr(o, "name") + "}", Operation = EnumOf<SummaryOperation>(o, "running", SummaryOperation.Sum),
                    SummarizedField = field, ValueType = field.ValueType,
                    EvaluationConditionType = EnumOf<RunningTotalCondition>(o, "resetOn", RunningTotalCondition.NoCondition)
                };
            }

            return field;
        }

        /// <summary>Finds the field a reference such as {Orders.Region}, {@Late} or {?Region} names.</summary>
        private static FieldDefinition ResolveField(ReportDocument report, string reference)
        {
            string inner = (reference ?? "").Trim().TrimStart('{').TrimEnd('}');
            FieldDefinition found;
            if (inner.StartsWith("@"))
                found = report.DataDefinition.FormulaFields.FirstOrDefault(f => Same(f.Name, inner.Substring(1)));
            else if (inner.StartsWith("?"))
                found = report.DataDefinition.ParameterFields.FirstOrDefault(f => Same(f.Name, inner.Substring(1)));
            else
            {
                string[] parts = inner.Split(new[] { '.' }, 2);
                found = parts.Length == 2 ? FindField(FindTable(report, parts[0]), parts[1]) : null;
            }

            return found ?? throw new InvalidDataException("The report names an unknown field: " + reference);
        }

        /// <summary>A database field's use count: its {Table.Field} references in objects, formulas, the record selection and groups.</summary>
        private static void CountFieldUse(ReportDocument report)
        {
            var texts = new List<string> { report.DataDefinition.RecordSelectionFormulaRaw };
            texts.AddRange(report.DataDefinition.FormulaFields.Select(f => f.Text));
            texts.AddRange(report.DataDefinition.Groups.Select(g => g.ConditionField.FormulaName));
            foreach (ReportObject item in report.ReportDefinition.Sections.SelectMany(s => s.ReportObjects))
            {
                FieldDefinition field = (item as FieldObject)?.DataSource ?? (item as BlobFieldObject)?.DataSource;
                field = (field as SummaryFieldDefinition)?.SummarizedField ?? (field as RunningTotalFieldDefinition)?.SummarizedField ?? field;
                if (field != null) texts.Add(field.FormulaName);
            }

            foreach (DatabaseFieldDefinition field in report.Database.Tables.SelectMany(t => t.Fields))
            {
                field.UseCount = texts.Sum(text => Regex.Matches(text ?? "", Regex.Escape(field.FormulaName), RegexOptions.IgnoreCase).Count);
            }
        }

        private static Table FindTable(ReportDocument report, string name) =>
            report.Database.Tables.FirstOrDefault(t => Same(t.Name, name)) ?? throw new InvalidDataException("The report names an unknown table: " + name);

        private static DatabaseFieldDefinition FindField(Table table, string name) =>
            table.Fields.FirstOrDefault(f => Same(f.Name, name)) ?? throw new InvalidDataException("Table " + table.Name + " has no field " + name);

        private static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        private static string Attr(XElement e, string name) => e.Attribute(name)?.Value;
        private static int Int(XElement e, string name) => int.Parse(Attr(e, name) ?? "0", CultureInfo.InvariantCulture);
        private static bool Bool(XElement e, string name) => bool.Parse(Attr(e, name) ?? "false");
        private static T EnumOf<T>(XElement e, string name, T fallback) where T : struct => Attr(e, name) == null ? fallback : (T)System.Enum.Parse(typeof(T), Attr(e, name));
        private static Color ColorOf(XElement e, string name, Color fallback) => Attr(e, name) == null ? fallback : Color.FromName(Attr(e, name));
        private static Font FontOf(XElement e) => new Font(Attr(e, "font") ?? "Arial", float.Parse(Attr(e, "fontSize") ?? "10", CultureInfo.InvariantCulture));
    }
}
