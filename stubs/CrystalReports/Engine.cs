// Stands in for CrystalDecisions.CrystalReports.Engine (Crystal Reports runtime): ReportDocument and what it holds.
// Load reads a plain report file of this stand-in's own making (ReportFile.cs), not a real .rpt.
using System;
using System.Drawing;
using CrystalDecisions.ReportAppServer.ClientDoc;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    /// <summary>
    /// Models the engine's report object tree. A ReportDocument owns get-only Database,
    /// DataDefinition, ReportDefinition, PrintOptions, ParameterFields and Subreports members,
    /// which ReportFile fills, mostly through the internal Add methods of the StandInList-based
    /// collections. Report objects carry Border and ObjectFormat objects whose ISCRObject slot can
    /// hold a client-side format object.
    /// </summary>
    public class ReportDocument : IDisposable
    {
        public string Name { get; set; }
        public Database Database { get; } = new Database();
        public DataDefinition DataDefinition { get; } = new DataDefinition();
        public ReportDefinition ReportDefinition { get; } = new ReportDefinition();
        public PrintOptions PrintOptions { get; } = new PrintOptions();
        public ParameterFields ParameterFields { get; } = new ParameterFields();
        public Subreports Subreports { get; } = new Subreports();
        public ISCDReportClientDocument ReportClientDocument { get; internal set; }

        /// <summary>Reads a report file written in the stand-in's own format (see ReportFile.cs).</summary>
        public void Load(string filename) => ReportFile.Load(this, filename);

        /// <summary>
        /// Dispose does nothing in this stub, while the real ReportDocument releases the engine
        /// resources held for the loaded report.
        /// </summary>
        public void Dispose() { }
    }

    public class Subreports : StandInList<ReportDocument> { internal void Add(ReportDocument report) => Items.Add(report); }

    public class Database
    {
        public Tables Tables { get; } = new Tables();
        public TableLinks Links { get; } = new TableLinks();
    }

    public class Table
    {
        public string Name { get; set; }
        public string Location { get; set; }
        public DatabaseFieldDefinitions Fields { get; } = new DatabaseFieldDefinitions();
    }

    public class Tables : StandInList<Table> { internal void Add(Table table) => Items.Add(table); }

    public class TableLink
    {
        public Table SourceTable { get; set; }
        public Table DestinationTable { get; set; }
        public LinkJoinType JoinType { get; set; }
        public DatabaseFieldDefinitions SourceFields { get; } = new DatabaseFieldDefinitions();
        public DatabaseFieldDefinitions DestinationFields { get; } = new DatabaseFieldDefinitions();
    }

    public class TableLinks : StandInList<TableLink> { internal void Add(TableLink link) => Items.Add(link); }

    public abstract class FieldDefinition
    {
        public string Name { get; set; }
        public string FormulaName { get; set; }
        public FieldKind Kind { get; protected set; }
        public FieldValueType ValueType { get; set; }
    }

    public class DatabaseFieldDefinition : FieldDefinition
    {
        public DatabaseFieldDefinition() { Kind = FieldKind.DatabaseField; }
        public string TableName { get; set; }
        /// <summary>How many places of the report use the field (objects, formulas, record selection, groups).</summary>
        public int UseCount { get; set; }
    }

    public class DatabaseFieldDefinitions : StandInList<DatabaseFieldDefinition> { internal void Add(DatabaseFieldDefinition field) => Items.Add(field); }

    public class FormulaFieldDefinition : FieldDefinition
    {
        public FormulaFieldDefinition() { Kind = FieldKind.FormulaField; }
        public string Text { get; set; }
    }

    public class FormulaFieldDefinitions : StandInList<FormulaFieldDefinition> { internal void Add(FormulaFieldDefinition field) => Items.Add(field); }

    public class ParameterFieldDefinition : FieldDefinition
    {
        public ParameterFieldDefinition() { Kind = FieldKind.ParameterField; }
        public string PromptText { get; set; }
        public ParameterValueKind ParameterValueKind { get; set; }
        public DiscreteOrRangeKind DiscreteOrRangeKind { get; set; }
        public bool EnableAllowMultipleValue { get; set; }
        public bool EnableNullValue { get; set; }
        public bool IsOptionalPrompt { get; set; }
        public ParameterValues DefaultValues { get; set; } = new ParameterValues();
        public ParameterValues CurrentValues { get; set; } = new ParameterValues();
    }

    public class ParameterFieldDefinitions : StandInList<ParameterFieldDefinition> { internal void Add(ParameterFieldDefinition field) => Items.Add(field); }

    public class SpecialVarFieldDefinition : FieldDefinition
    {
        public SpecialVarFieldDefinition() { Kind = FieldKind.SpecialVarField; }
        public SpecialVarType SpecialVarType { get; set; }
    }

    public class SummaryFieldDefinition : FieldDefinition
    {
        public SummaryFieldDefinition() { Kind = FieldKind.SummaryField; }
        public SummaryOperation Operation { get; set; }
        public FieldDefinition SummarizedField { get; set; }
        public Group Group { get; set; }
    }

    public class RunningTotalFieldDefinition : FieldDefinition
    {
        public RunningTotalFieldDefinition() { Kind = FieldKind.RunningTotalField; }
        public SummaryOperation Operation { get; set; }
        public FieldDefinition SummarizedField { get; set; }
        public RunningTotalCondition EvaluationConditionType { get; set; }
    }

    public class Group
    {
        public FieldDefinition ConditionField { get; set; }
    }

    public class Groups : StandInList<Group> { internal void Add(Group group) => Items.Add(group); }

    public class SortField
    {
        public FieldDefinition Field { get; set; }
        public SortDirection SortDirection { get; set; }
    }

    public class SortFields : StandInList<SortField> { internal void Add(SortField field) => Items.Add(field); }

    public class DataDefinition
    {
        public string RecordSelectionFormulaRaw { get; set; } = "";
        public FormulaFieldDefinitions FormulaFields { get; } = new FormulaFieldDefinitions();
        public ParameterFieldDefinitions ParameterFields { get; } = new ParameterFieldDefinitions();
        public Groups Groups { get; } = new Groups();
        public SortFields SortFields { get; } = new SortFields();
    }

    public class PrintOptions
    {
        public PaperSize PaperSize { get; set; }
        public PaperOrientation PaperOrientation { get; set; }
        public int PageContentWidth { get; set; }
        public int PageContentHeight { get; set; }
        public PageMargins PageMargins { get; set; } = new PageMargins();
    }

    /// <summary>Base of the engine's objects; ISCRObject is the client-side model object behind one.</summary>
    public abstract class EngineObjectBase
    {
        internal object ISCRObject { get; set; }
    }

    public class ReportDefinition
    {
        public Areas Areas { get; } = new Areas();
        public Sections Sections { get; } = new Sections();
    }

    public class Area : EngineObjectBase
    {
        public string Name { get; set; }
        public AreaSectionKind Kind { get; set; }
        public Sections Sections { get; } = new Sections();
    }

    public class Areas : StandInList<Area> { internal void Add(Area area) => Items.Add(area); }

    public class SectionFormat : EngineObjectBase
    {
        public bool EnableNewPageAfter { get; set; }
        public bool EnableNewPageBefore { get; set; }
        public bool EnableKeepTogether { get; set; }
        public bool EnableSuppress { get; set; }
    }

    public class Section : EngineObjectBase
    {
        public string Name { get; set; }
        public int Height { get; set; }
        public SectionFormat SectionFormat { get; } = new SectionFormat();
        public ReportObjects ReportObjects { get; } = new ReportObjects();
    }

    public class Sections : StandInList<Section> { internal void Add(Section section) => Items.Add(section); }

    public class Border : EngineObjectBase
    {
        public Color BackgroundColor { get; set; } = Color.Transparent;
        public Color BorderColor { get; set; } = Color.Black;
        public LineStyle LeftLineStyle { get; set; }
        public LineStyle RightLineStyle { get; set; }
        public LineStyle TopLineStyle { get; set; }
        public LineStyle BottomLineStyle { get; set; }
    }

    public class ObjectFormat : EngineObjectBase
    {
        public bool EnableCanGrow { get; set; }
        public bool EnableSuppress { get; set; }
        public Alignment HorizontalAlignment { get; set; }
    }

    public class ReportObject : EngineObjectBase
    {
        public string Name { get; set; }
        public ReportObjectKind Kind { get; set; }
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public Border Border { get; } = new Border();
        public ObjectFormat ObjectFormat { get; } = new ObjectFormat();
    }

    public class ReportObjects : StandInList<ReportObject> { internal void Add(ReportObject item) => Items.Add(item); }

    public class TextObject : ReportObject
    {
        public string Text { get; set; }
        public Color Color { get; set; } = Color.Black;
        public Font Font { get; set; }
    }

    public class FieldObject : ReportObject
    {
        public FieldDefinition DataSource { get; set; }
        public Color Color { get; set; } = Color.Black;
        public Font Font { get; set; }
    }

    public class BlobFieldObject : ReportObject
    {
        public FieldDefinition DataSource { get; set; }
    }

    public class SubreportObject : ReportObject
    {
        public string SubreportName { get; set; }
    }

    public abstract class DrawingObject : ReportObject
    {
        public int Bottom { get; set; }
        public string EndSectionName { get; set; }
        public int LineThickness { get; set; }
    }

    public class LineObject : DrawingObject
    {
        public LineStyle LineStyle { get; set; }
        public Color LineColor { get; set; } = Color.Black;
    }

    public class BoxObject : DrawingObject
    {
        public Color FillColor { get; set; } = Color.Transparent;
    }
}
