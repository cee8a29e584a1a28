/*
 * Plain data classes that hold what is read from one report: its tables, the links between them,
 * fields, formulas, parameters, subreports, plus layout and SQL query results and their errors.
 * There is no behavior here, only settable properties. Each list property starts as an empty list,
 * so callers can add items without allocating one first. Subreports reuse the root shape through
 * inheritance, so a report forms a tree of results.
 */
using System;
using System.Collections.Generic;
using System.Web.Script.Serialization;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.ReportAppServer;
using CrystalDecisions.ReportAppServer.DataDefModel;
using CrystalDecisions.Shared;

namespace CrystalImportBridge_4_8
{
    /// <summary>
    /// Root of the result tree. Bool properties stay false and strings stay null until something
    /// assigns them, so an unset value cannot be told apart from one that was set to the same
    /// default.
    /// </summary>
    public class CrystalImportResult
    {
        public string SourcePath { get; set; }
        public string ReportName { get; set; }
        public string RecordSelectionFormulaRaw { get; set; }
        public string AdvancedFiltering { get; set; }
        public bool AdvancedFilteringOption { get; set; }
        public string LayoutOutputPath { get; set; }
        public bool LayoutImportSucceeded { get; set; }
        public string LayoutImportError { get; set; }
        public string SqlQueryString { get; set; }
        public string SqlQuerySource { get; set; }
        public string SqlQueryError { get; set; }
        public bool UsesFullyQualifiedTableNames { get; set; }

        /// <summary>
        /// The list initializers run only at construction. A setter can still replace any of these
        /// lists with null.
        /// </summary>
        public List<CrystalTableInfo> Tables { get; set; } = new List<CrystalTableInfo>();
        public List<CrystalLinkInfo> Links { get; set; } = new List<CrystalLinkInfo>();
        public List<CrystalFieldInfo> Fields { get; set; } = new List<CrystalFieldInfo>();
        public List<CrystalFormulaInfo> Formulas { get; set; } = new List<CrystalFormulaInfo>();
        public List<CrystalParameterInfo> Parameters { get; set; } = new List<CrystalParameterInfo>();
        /// <summary>
        /// Holds CrystalSubreportInfo, which itself derives from this class and so has its own
        /// SubReports list. Nesting can therefore go to any depth, with separate lists at each
        /// level.
        /// </summary>
        public List<CrystalSubreportInfo> SubReports { get; set; } = new List<CrystalSubreportInfo>();
    }

    /// <summary>
    /// Sealed subclass that carries every root property plus three strings of its own, so a
    /// subreport is described exactly like a full report.
    /// </summary>
    public sealed class CrystalSubreportInfo : CrystalImportResult
    {
        public string ControlName { get; set; }
        public string QueryTableName { get; set; }
        public string LayoutXml { get; set; }
    }

    public sealed class CrystalTableInfo
    {
        public string TableAlias { get; set; }
        public string TableName { get; set; }
        public string TablePrefix { get; set; }
        public string QualifiedName { get; set; }
        public string CommandText { get; set; }
    }

    public sealed class CrystalLinkInfo
    {
        public string SourceTable { get; set; }
        public string SourceField { get; set; }
        public string DestinationTable { get; set; }
        public string DestinationField { get; set; }
        public string Type { get; set; }
    }

    public sealed class CrystalFieldInfo
    {
        public string Schema { get; set; }
        public string Table { get; set; }
        public string Field { get; set; }
        public string Type { get; set; }
        public string QualifiedName { get; set; }
    }

    public sealed class CrystalFormulaInfo
    {
        public string Name { get; set; }
        public string FormulaName { get; set; }
        public string Text { get; set; }
        public string ValueType { get; set; }
    }

    public sealed class CrystalParameterInfo
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string DataType { get; set; }
        public string Description { get; set; }
        public string PromptText { get; set; }
        public string ParameterValueKind { get; set; }
        public string DiscreteOrRangeKind { get; set; }
        public bool AllowMultiple { get; set; }
        public bool IsRange { get; set; }
        public bool AllowNull { get; set; }
        public bool IsOptional { get; set; }
        /// <summary>
        /// Stays 0 unless assigned, so an entry that was never set looks the same as one at
        /// position zero.
        /// </summary>
        public int Order { get; set; }
        /// <summary>
        /// DefaultValues and CurrentValues are separate lists of the same element type, and both
        /// start empty.
        /// </summary>
        public List<CrystalParameterValueInfo> DefaultValues { get; set; } = new List<CrystalParameterValueInfo>();
        public List<CrystalParameterValueInfo> CurrentValues { get; set; } = new List<CrystalParameterValueInfo>();
    }

    /// <summary>
    /// Value and Description pair, both strings, shared by the DefaultValues and CurrentValues
    /// lists.
    /// </summary>
    public sealed class CrystalParameterValueInfo
    {
        public string Value { get; set; }
        public string Description { get; set; }
    }
}
