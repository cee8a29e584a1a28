// Stands in for CrystalDecisions.Shared (Crystal Reports runtime): enums, parameter values and parameter fields.
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    /// <summary>List base of the stand-in's collections: Count, an index and enumeration.</summary>
    public abstract class StandInList<T> : IEnumerable<T>
    {
        internal readonly List<T> Items = new List<T>();
        public int Count => Items.Count;
        public T this[int index] => Items[index];
        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => Items.GetEnumerator();
    }

    public enum LinkJoinType { Equal, LeftOuter, RightOuter }
    public enum DiscreteOrRangeKind { DiscreteValue, RangeValue, DiscreteAndRangeValue }
    public enum ParameterValueKind { StringParameter, NumberParameter, CurrencyParameter, BooleanParameter, DateParameter, DateTimeParameter, TimeParameter }
    public enum ParameterType { ReportParameter }
    /// <summary>
    /// ParameterFieldUsage2 has no members in this stub, so its only value is the default 0, unlike
    /// Crystal Reports, whose enum names usage flags.
    /// </summary>
    [Flags] public enum ParameterFieldUsage2 { }
    public enum FieldKind { DatabaseField, FormulaField, ParameterField, SummaryField, RunningTotalField, SpecialVarField, GroupNameField }
    public enum ReportObjectKind { FieldObject, TextObject, BlobFieldObject, PictureObject, LineObject, BoxObject, SubreportObject, ChartObject, CrossTabObject }
    public enum AreaSectionKind { ReportHeader, PageHeader, GroupHeader, Detail, GroupFooter, PageFooter, ReportFooter }
    public enum SpecialVarType { PageNumber, PageNofM, TotalPageCount, PrintDate, PrintTime, ModificationDate, ModificationTime, DataDate, DataTime }
    public enum SummaryOperation { Sum, Average, Count, DistinctCount, Maximum, Minimum, Median, SampleVariance, PopulationVariance, SampleStandardDeviation, PopulationStandardDeviation }
    public enum RunningTotalCondition { NoCondition, OnChangeOfGroup }
    public enum SortDirection { AscendingOrder, DescendingOrder }
    public enum Alignment { LeftAlign, HorizontalCenterAlign, RightAlign, Justified }
    public enum LineStyle { NoLine, SingleLine, DashLine, DotLine }
    public enum PaperOrientation { Portrait, Landscape }

    // 21 to 24 are left free: the callers treat those raw values on their own.
    public enum FieldValueType
    {
        UnknownField, StringField, NumberField, CurrencyField, BooleanField, DateField, TimeField, DateTimeField,
        Int8sField, Int8uField, Int16sField, Int16uField, Int32sField, Int32uField, TransientMemoField, PersistentMemoField,
        BlobField, ChartField, BitmapField, IconField, PictureField, OleField = 25, SameAsInputField
    }

    public enum PaperSize
    {
        DefaultPaperSize, PaperLetter, PaperLetterSmall, PaperTabloid, PaperLedger, PaperLegal, PaperStatement, PaperExecutive,
        PaperA4, PaperA4Small, PaperA5, PaperB4, PaperB5, PaperFolio, PaperQuarto, Paper10x14, Paper11x17, PaperNote,
        PaperEnvelope9, PaperEnvelope10, PaperEnvelope11, PaperEnvelope12, PaperEnvelope14, PaperCsheet, PaperDsheet, PaperEsheet,
        PaperEnvelopeDL, PaperEnvelopeC5, PaperEnvelopeC3, PaperEnvelopeC4, PaperEnvelopeC6, PaperEnvelopeC65,
        PaperEnvelopeB4, PaperEnvelopeB5, PaperEnvelopeB6, PaperEnvelopeItaly, PaperEnvelopeMonarch,
        PaperFanfoldUS, PaperFanfoldStdGerman, PaperFanfoldLegalGerman
    }

    /// <summary>Page margins in twips.</summary>
    public class PageMargins
    {
        public int leftMargin;
        public int rightMargin;
        public int topMargin;
        public int bottomMargin;
    }

    public abstract class ParameterValue
    {
        public string Description { get; set; }
    }

    public class ParameterDiscreteValue : ParameterValue
    {
        public object Value { get; set; }
    }

    public class ParameterRangeValue : ParameterValue
    {
        public object StartValue { get; set; }
        public object EndValue { get; set; }
    }

    public class ParameterValues : StandInList<ParameterValue>
    {
        /// <summary>
        /// Add is internal in this stub, so code outside this assembly can't fill the collection,
        /// unlike Crystal Reports, where ParameterValues.Add is public.
        /// </summary>
        internal void Add(ParameterValue value) => Items.Add(value);
    }

    /// <summary>A report's parameter as ReportDocument.ParameterFields gives it.</summary>
    public class ParameterField
    {
        public string Name { get; set; }
        public string PromptText { get; set; }
        public ParameterType ReportParameterType { get; set; }
        public ParameterValueKind ParameterValueType { get; set; }
        public ParameterFieldUsage2 ParameterFieldUsage2 { get; set; }
        public bool EnableAllowMultipleValue { get; set; }
        public ParameterValues DefaultValues { get; set; } = new ParameterValues();
        public ParameterValues CurrentValues { get; set; } = new ParameterValues();
        public Hashtable Attributes { get; } = new Hashtable(StringComparer.OrdinalIgnoreCase);
    }

    public class ParameterFields : StandInList<ParameterField>
    {
        /// <summary>
        /// Add is internal here as well, whereas Crystal Reports lets callers build a
        /// ParameterFields collection and add fields with a public Add.
        /// </summary>
        internal void Add(ParameterField field) => Items.Add(field);
    }

    public class NameValuePair2
    {
        public object Name { get; set; }
        public object Value { get; set; }
    }

    public class NameValuePairs2 : StandInList<NameValuePair2>
    {
        public object Lookup(object name) => Items.Find(item => Equals(item.Name, name))?.Value;
    }

    public class DbConnectionAttributes
    {
        public NameValuePairs2 Collection { get; } = new NameValuePairs2();
    }
}
