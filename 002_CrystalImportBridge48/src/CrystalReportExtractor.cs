/*
 * Loads a Crystal Reports file with ReportDocument and copies its used tables, join links, used
 * fields, formulas, record selection filter, prompts and SQL into a CrystalImportResult. The same
 * steps then run for each subreport, into a CrystalSubreportInfo, which the extract methods accept
 * as a CrystalImportResult. The steps must run in a fixed order: the filter inlines formula text
 * gathered just before it, and the SQL step reads the tables, fields and links already collected.
 * When Crystal returns no SQL statement, a SELECT with joins is assembled from that collected
 * data. The filter is rewritten into another expression syntax by plain string replacements.
 */
using System;
using System.IO;
using System.Collections.Generic;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;
using System.Web;
using CrystalDecisions.ReportAppServer.Controllers;
using CrystalDecisions.ReportAppServer.DataDefModel;
using System.Linq;
using System.Globalization;

namespace CrystalImportBridge_4_8
{
    /// <summary>
    /// Holds no state of its own: every result travels through the CrystalImportResult passed
    /// between the helpers.
    /// </summary>
    internal static class CrystalReportExtractor
    {
        /// <summary>
        /// Returns a filled result for one report file. The ReportDocument is disposed when the
        /// using block ends, so every value must already be copied into the result before the
        /// return. Nothing in this method catches exceptions, so a failure in Load or in any
        /// unguarded step reaches the caller.
        /// </summary>
        public static CrystalImportResult Extract(string fileName)
        {
            using (ReportDocument crystalReport = new ReportDocument())
            {
                crystalReport.Load(fileName);

                // ReportName drops folder and extension, so "Sales.rpt" gives "Sales".
                var result = new CrystalImportResult
                {
                    SourcePath = fileName,
                    ReportName = Path.GetFileNameWithoutExtension(fileName)
                };

                ExtractTables(crystalReport, result);
                ExtractLinks(crystalReport, result);
                ExtractFields(crystalReport, result);
                // Formulas must be collected before ExtractFilter, which replaces {@name}
                // references in the filter with the text stored here.
                ExtractFormulas(crystalReport, result);
                ExtractFilter(crystalReport, result);
                ExtractParameters(crystalReport, result);
                // Runs after tables, fields and links, because its fallback query is built only
                // from those three lists.
                ExtractSqlQuery(crystalReport, result);
                ExtractSubreports(crystalReport, result);

                return result;
            }
        }

        /// <summary>
        /// Adds one CrystalSubreportInfo per subreport of the given report, running the same steps
        /// as Extract except the subreport step itself, so subreports placed inside subreports are
        /// not visited. The used-name set is shared by the whole loop, which keeps every
        /// QueryTableName unique within this report.
        /// </summary>
        private static void ExtractSubreports(ReportDocument crystalReport, CrystalImportResult result)
        {
            Dictionary<string, string> controlNames = GetSubreportControlNames(crystalReport);
            // Case-insensitive, so subreports named "Detail" and "detail" get "Detail" and
            // "detail2".
            var usedQueryTableNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            for (int i = 0; i < crystalReport.Subreports.Count; i++)
            {
                ReportDocument subreport = crystalReport.Subreports[i];
                // A blank name is replaced by its one-based position, so the first subreport
                // becomes "Subreport1".
                string subreportName = string.IsNullOrWhiteSpace(subreport.Name)
                    ? "Subreport" + (i + 1).ToString(CultureInfo.InvariantCulture)
                    : subreport.Name;
                string controlName;
                // When no report object points at this subreport, or its object has a blank name,
                // the subreport name doubles as the control name.
                if (!controlNames.TryGetValue(subreportName, out controlName) || string.IsNullOrWhiteSpace(controlName))
                {
                    controlName = subreportName;
                }

                CrystalSubreportInfo subreportInfo = new CrystalSubreportInfo
                {
                    SourcePath = result.SourcePath,
                    ReportName = subreportName,
                    ControlName = controlName,
                    QueryTableName = MakeUniqueQueryTableName(subreportName, usedQueryTableNames)
                };

                ExtractTables(subreport, subreportInfo);
                ExtractLinks(subreport, subreportInfo);
                ExtractFields(subreport, subreportInfo);
                ExtractFormulas(subreport, subreportInfo);
                ExtractFilter(subreport, subreportInfo);
                ExtractParameters(subreport, subreportInfo);
                ExtractSqlQuery(subreport, subreportInfo);

                result.SubReports.Add(subreportInfo);
            }
        }

        /// <summary>
        /// Walks every section's report objects and maps each subreport name to the name of the
        /// object that shows it. Keys are compared without case; when one subreport is placed
        /// twice, the first object found keeps the entry, and objects with a blank subreport name
        /// are skipped.
        /// </summary>
        private static Dictionary<string, string> GetSubreportControlNames(ReportDocument crystalReport)
        {
            Dictionary<string, string> controlNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            foreach (CrystalDecisions.CrystalReports.Engine.Section section in crystalReport.ReportDefinition.Sections)
            {
                foreach (ReportObject reportObject in section.ReportObjects)
                {
                    SubreportObject subreportObject = reportObject as SubreportObject;
                    if (subreportObject != null && !string.IsNullOrWhiteSpace(subreportObject.SubreportName) && !controlNames.ContainsKey(subreportObject.SubreportName))
                    {
                        controlNames.Add(subreportObject.SubreportName, subreportObject.Name);
                    }
                }
            }

            return controlNames;
        }

        /// <summary>
        /// Cleans the name, then tries base, base2, base3 and so on until HashSet.Add accepts one,
        /// which also records it in usedNames. For example a second "Sales Detail" returns
        /// "Sales_Detail2".
        /// </summary>
        private static string MakeUniqueQueryTableName(string name, HashSet<string> usedNames)
        {
            string baseName = CleanIdentifierName(name, "Subreport");
            string uniqueName = baseName;
            int duplicateIndex = 2;
            while (!usedNames.Add(uniqueName))
            {
                uniqueName = baseName + duplicateIndex.ToString(CultureInfo.InvariantCulture);
                duplicateIndex++;
            }
            return uniqueName;
        }

        /// <summary>
        /// Each character that is not a letter, digit or underscore becomes an underscore;
        /// splitting on underscores with empty entries removed then collapses runs and drops
        /// leading and trailing ones. " Sales - Detail " becomes "Sales_Detail". Null, or text with
        /// no letter or digit, gives the fallback.
        /// </summary>
        private static string CleanIdentifierName(string name, string fallback)
        {
            string safe = new string((name ?? "").Select(ch => char.IsLetterOrDigit(ch) || ch == '_' ? ch : '_').ToArray());
            safe = string.Join("_", safe.Split(new char[] { '_' }, StringSplitOptions.RemoveEmptyEntries));
            if (!string.IsNullOrWhiteSpace(safe))
            {
                return safe;
            }

            return fallback;
        }

        /// <summary>
        /// Adds each table that CheckTableUse reports as used. The same index i is passed to the
        /// client-document lookups, so the engine's table list and the client document's list are
        /// read position by position. When two tables share an alias, compared without case, only
        /// the first is kept.
        /// </summary>
        private static void ExtractTables(ReportDocument crystalReport, CrystalImportResult result)
        {
            for (int i = 0; i < crystalReport.Database.Tables.Count; i++)
            {
                if (CheckTableUse(crystalReport.Database.Tables[i], crystalReport))
                {
                    // E.g. "Sales.dbo.Orders" splits into schema "dbo" and table "Orders", so
                    // TableName becomes "dbo.Orders".
                    string qualifiedTableName = GetCrystalTableQualifiedName(crystalReport, i);
                    TableParts tableParts = SplitQualifiedTableName(qualifiedTableName);

                    CrystalTableInfo table = new CrystalTableInfo
                    {
                        TableAlias = crystalReport.Database.Tables[i].Name,
                        QualifiedName = qualifiedTableName,
                        TableName = BuildSelectedConnectionObjectName(tableParts),
                        CommandText = GetCrystalCommandText(crystalReport, i)
                    };
                    // Null when the qualified name has a single part.
                    table.TablePrefix = tableParts.Schema;

                    // The flag is only ever set to true, so one three-part name anywhere marks the
                    // whole result, even if that table is later skipped as a duplicate alias.
                    if (IsFullyQualifiedSqlObjectName(qualifiedTableName))
                    {
                        result.UsesFullyQualifiedTableNames = true;
                    }

                    if (result.Tables.All(x => !StringComparer.OrdinalIgnoreCase.Equals(x.TableAlias, table.TableAlias)))
                    {
                        result.Tables.Add(table);
                    }
                }
            }
        }

        private static void ExtractLinks(ReportDocument crystalReport, CrystalImportResult result)
        {
            // Get the ReportClientDocument that we will need later on
            dynamic rptClientDoc = TryGetReportClientDocument(crystalReport);

            // Go through the list of links Crystal has
            for (int i = 0; i < crystalReport.Database.Links.Count; i++)
            {
                CrystalDecisions.CrystalReports.Engine.TableLink crystalLink = crystalReport.Database.Links[i];

                //If the link is being used then process it
                if (CheckLinkUse(crystalLink, crystalReport))
                {
                    //For each link there can be multiple joins. "Job_ID = Job_ID and Job_Year = Job_Year". Go through each one individually
                    for (int j = 0; j < crystalLink.SourceFields.Count; j++)
                    {
                        // SourceFields[j] and DestinationFields[j] are paired by position, and
                        // every pair of one Crystal link gets the same join type from link index
                        // i. Table names with three or more parts keep only their last part.
                        result.Links.Add(new CrystalLinkInfo
                        {
                            SourceTable = NormalizeCrystalTableReference(crystalLink.SourceFields[j].TableName),
                            SourceField = crystalLink.SourceFields[j].Name,
                            DestinationTable = NormalizeCrystalTableReference(crystalLink.DestinationFields[j].TableName),
                            DestinationField = crystalLink.DestinationFields[j].Name,
                            Type = ConvertJoinType(crystalLink, rptClientDoc, i)
                        });
                    }
                }
            }
        }



        /// <summary>
        /// Adds every field whose UseCount is above zero, from every table in the database, without
        /// deduplication. For "Sales.dbo.Orders" and field "Total", Schema is "dbo", Table is
        /// "Orders" and QualifiedName is "dbo.Orders.Total".
        /// </summary>
        private static void ExtractFields(ReportDocument crystalReport, CrystalImportResult result)
        {
            for (int i = 0; i < crystalReport.Database.Tables.Count; i++)
            {
                TableParts tableParts = SplitQualifiedTableName(GetCrystalTableQualifiedName(crystalReport, i));

                for (int j = 0; j < crystalReport.Database.Tables[i].Fields.Count; j++)
                {
                    DatabaseFieldDefinition field = crystalReport.Database.Tables[i].Fields[j];
                    if (field.UseCount > 0)
                    {
                        result.Fields.Add(new CrystalFieldInfo
                        {
                            Schema = tableParts.Schema,
                            Table = tableParts.Table,
                            Field = field.Name,
                            QualifiedName = BuildSelectedConnectionObjectName(tableParts) + "." + field.Name,
                            Type = "Data Field"
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Reads the raw record selection formula; when it is null or empty nothing is set, so
        /// AdvancedFilteringOption keeps its earlier value. Otherwise the formula references are
        /// inlined, prompt tokens are renamed, and the rewritten text goes to AdvancedFiltering
        /// while the raw text is kept unchanged.
        /// </summary>
        private static void ExtractFilter(ReportDocument crystalReport, CrystalImportResult result)
        {
            string filterValue = Convert.ToString(crystalReport.DataDefinition.RecordSelectionFormulaRaw);
            if (string.IsNullOrEmpty(filterValue))
            {
                return;
            }

            // Relies on result.Formulas already being filled by ExtractFormulas.
            string normalizedFilter = ReplaceCrystalFormulaReferences(filterValue, result.Formulas);

            HashSet<string> processedParameters = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Every prompt token of the reduced filter becomes the template name ExtractParameters
            // builds, so {?Region} becomes ?Region? and {?Start Date} ?Start_Date?. Each name is
            // replaced only once.
            for (int i = 0; i < crystalReport.DataDefinition.ParameterFields.Count; i++)
            {
                // FormulaName holds the braced token, e.g. "{?Region}", so stripping the braces
                // leaves "?Region".
                string parameterName = crystalReport.DataDefinition.ParameterFields[i].FormulaName.Replace("{", "").Replace("}", "");
                if (processedParameters.Add(parameterName))
                {
                    normalizedFilter = normalizedFilter.Replace("{" + parameterName + "}", "{?" + parameterName.Replace("?", "").Replace(" ", "_") + "?}");
                }
            }

            result.RecordSelectionFormulaRaw = filterValue;
            // The brace removal in the conversion is what turns the "{?Region?}" form written
            // above into "?Region?".
            result.AdvancedFiltering = ConvertToXtraReportSyntax(normalizedFilter);
            result.AdvancedFilteringOption = true;
        }

        /// <summary>
        /// Collects formula fields under a cleaned name. A blank cleaned name, or one already
        /// present (compared without case), is skipped, so the first formula with a given name
        /// wins.
        /// </summary>
        private static void ExtractFormulas(ReportDocument crystalReport, CrystalImportResult result)
        {
            for (int i = 0; i < crystalReport.DataDefinition.FormulaFields.Count; i++)
            {
                FormulaFieldDefinition formula = crystalReport.DataDefinition.FormulaFields[i];
                string formulaName = CleanCrystalFormulaName(formula.FormulaName);

                if (!string.IsNullOrWhiteSpace(formulaName)
                    && !result.Formulas.Any(existing => StringComparer.OrdinalIgnoreCase.Equals(existing.Name, formulaName)))
                {
                    result.Formulas.Add(new CrystalFormulaInfo
                    {
                        Name = formulaName,
                        FormulaName = formula.FormulaName,
                        Text = Convert.ToString(formula.Text),
                        ValueType = Convert.ToString(formula.ValueType)
                    });
                }
            }
        }

        private static string ReplaceCrystalFormulaReferences(string value, IEnumerable<CrystalFormulaInfo> formulas)
        {
            if (string.IsNullOrWhiteSpace(value) || formulas == null)
            {
                return value;
            }

            foreach (CrystalFormulaInfo formula in formulas.Where(item => !string.IsNullOrWhiteSpace(item.Name)).OrderByDescending(item => item.Name.Length))
            {
                // A formula with blank text falls back to its own braced name, so the reference is
                // rewritten to "({@X})" rather than removed.
                string formulaText = (formula.Text ?? "").Trim();
                if (string.IsNullOrWhiteSpace(formulaText))
                {
                    formulaText = formula.FormulaName ?? formula.Name;
                }

                // Trailing semicolons are dropped, so "{Orders.Total} * 2;" becomes
                // "({Orders.Total} * 2)".
                formulaText = formulaText.Trim().TrimEnd(';').Trim();
                string replacement = "(" + formulaText + ")";
                // Whitespace is allowed after "@" and before "}", and matching ignores case, so
                // "{@ total }" also matches a formula named "Total".
                string pattern = @"\{\@\s*" + System.Text.RegularExpressions.Regex.Escape(formula.Name) + @"\s*\}";
                value = System.Text.RegularExpressions.Regex.Replace(value, pattern, replacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            }

            return value;
        }

        private static string CleanCrystalFormulaName(string formulaName)
        {
            string value = (formulaName ?? "").Trim();
            if (value.StartsWith("{@", StringComparison.OrdinalIgnoreCase) && value.EndsWith("}", StringComparison.Ordinal))
            {
                value = value.Substring(2, value.Length - 3);
            }
            else
            {
                value = value.Trim('{', '}', '@');
            }

            return value.Trim();
        }

        /// <summary>
        /// Adds one entry per prompt, named "?" + the name without question marks and with spaces
        /// turned to underscores + "?", so "{?Start Date}" becomes "?Start_Date?". Order counts
        /// only the prompts that are added, so it runs 1, 2, 3 with no gaps. The name set is local,
        /// so a subreport may reuse a name used by the main report.
        /// </summary>
        private static void ExtractParameters(ReportDocument crystalReport, CrystalImportResult result)
        {
            int parameterOrder = 1;
            HashSet<string> templateNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            for (int i = 0; i < crystalReport.DataDefinition.ParameterFields.Count; i++)
            {
                ParameterFieldDefinition parameter = crystalReport.DataDefinition.ParameterFields[i];
                string parameterName = parameter.FormulaName.Replace("{", "").Replace("}", "");

                // Any name containing "?PM-", in any case, is skipped without using up an Order
                // number.
                if (parameterName.ToUpperInvariant().Contains("?PM-"))
                {
                    continue;
                }

                string templateName = "?" + parameterName.Replace("?", "").Replace(" ", "_") + "?";
                // Two prompts that map to the same template name, e.g. "Start Date" and
                // "Start_Date", keep only the first.
                if (!templateNames.Add(templateName))
                {
                    continue;
                }

                // The enum values are turned into their names, and those names are what the two
                // converter methods compare.
                string valueKind = Convert.ToString(parameter.ParameterValueKind);
                string rangeKind = Convert.ToString(parameter.DiscreteOrRangeKind);
                bool allowMultiple = parameter.EnableAllowMultipleValue;
                bool isRangeParameter = (parameter.DiscreteOrRangeKind == CrystalDecisions.Shared.DiscreteOrRangeKind.RangeValue
                    || parameter.DiscreteOrRangeKind == CrystalDecisions.Shared.DiscreteOrRangeKind.DiscreteAndRangeValue);

                result.Parameters.Add(new CrystalParameterInfo
                {
                    Name = templateName,
                    Type = ConvertCrystalParameterType(valueKind, rangeKind, allowMultiple),
                    DataType = ConvertCrystalParameterDataType(valueKind, rangeKind, allowMultiple),
                    Description = parameter.PromptText,
                    PromptText = parameter.PromptText,
                    ParameterValueKind = valueKind,
                    DiscreteOrRangeKind = rangeKind,
                    AllowMultiple = allowMultiple,
                    IsRange = isRangeParameter,
                    AllowNull = parameter.EnableNullValue,
                    IsOptional = parameter.IsOptionalPrompt,
                    DefaultValues = ExtractParameterValues(parameter.DefaultValues),
                    CurrentValues = ExtractParameterValues(parameter.CurrentValues),
                    Order = parameterOrder++
                });
            }
        }

        /// <summary>
        /// The multiple-value and range test comes first, so a date prompt that allows ranges gives
        /// "IN No Parenthesis", not "Date Time Picker". Date, date-time and time prompts give "Date
        /// Time Picker", and every other kind gives "Value".
        /// </summary>
        private static string ConvertCrystalParameterType(string valueKind, string rangeKind, bool allowsMultiple)
        {
            if (allowsMultiple
                || string.Equals(rangeKind, "RangeValue", StringComparison.OrdinalIgnoreCase)
                || string.Equals(rangeKind, "DiscreteAndRangeValue", StringComparison.OrdinalIgnoreCase))
            {
                return "IN No Parenthesis";
            }

            if (string.Equals(valueKind, "DateParameter", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valueKind, "DateTimeParameter", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valueKind, "TimeParameter", StringComparison.OrdinalIgnoreCase))
            {
                return "Date Time Picker";
            }

            return "Value";
        }

        /// <summary>
        /// Uses the same precedence as the type mapping: multiple or range prompts are "String"
        /// whatever their kind. Otherwise dates and times give "DateTime", numbers "Integer",
        /// currency "Decimal", strings and booleans "String", and any other kind "None".
        /// </summary>
        private static string ConvertCrystalParameterDataType(string valueKind, string rangeKind, bool allowsMultiple)
        {
            if (allowsMultiple
                || string.Equals(rangeKind, "RangeValue", StringComparison.OrdinalIgnoreCase)
                || string.Equals(rangeKind, "DiscreteAndRangeValue", StringComparison.OrdinalIgnoreCase))
            {
                return "String";
            }

            if (string.Equals(valueKind, "DateParameter", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valueKind, "DateTimeParameter", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valueKind, "TimeParameter", StringComparison.OrdinalIgnoreCase))
            {
                return "DateTime";
            }

            if (string.Equals(valueKind, "NumberParameter", StringComparison.OrdinalIgnoreCase))
            {
                return "Integer";
            }

            if (string.Equals(valueKind, "CurrencyParameter", StringComparison.OrdinalIgnoreCase))
            {
                return "Decimal";
            }

            if (string.Equals(valueKind, "StringParameter", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valueKind, "BooleanParameter", StringComparison.OrdinalIgnoreCase))
            {
                return "String";
            }

            return "None";
        }

        /// <summary>
        /// Null input gives an empty list. A discrete value keeps its formatted value, and a range
        /// becomes "start to end", so 10 to 20 gives "10 to 20"; an empty end gives "10 to ".
        /// Values of any other kind are skipped.
        /// </summary>
        private static List<CrystalParameterValueInfo> ExtractParameterValues(ParameterValues values)
        {
            List<CrystalParameterValueInfo> results = new List<CrystalParameterValueInfo>();
            if (values == null)
            {
                return results;
            }

            foreach (ParameterValue item in values)
            {
                ParameterDiscreteValue discreteValue = item as ParameterDiscreteValue;
                if (discreteValue != null)
                {
                    results.Add(new CrystalParameterValueInfo
                    {
                        Value = FormatParameterValue(discreteValue.Value),
                        Description = discreteValue.Description
                    });
                    continue;
                }

                ParameterRangeValue rangeValue = item as ParameterRangeValue;
                if (rangeValue != null)
                {
                    results.Add(new CrystalParameterValueInfo
                    {
                        Value = FormatParameterValue(rangeValue.StartValue) + " to " + FormatParameterValue(rangeValue.EndValue),
                        Description = rangeValue.Description
                    });
                }
            }

            return results;
        }

        /// <summary>
        /// Null gives an empty string. A DateTime keeps only its date as yyyy-MM-dd, and any other
        /// value uses the invariant culture, so 1.5 stays "1.5" whatever the machine's culture.
        /// </summary>
        private static string FormatParameterValue(object value)
        {
            if (value == null)
            {
                return "";
            }

            if (value is DateTime)
            {
                return ((DateTime)value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            }

            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Asks the client document's rowset controller for the SQL statement. An exception only
        /// stores its message in SqlQueryError, and the method carries on. With no statement, the
        /// fallback builder is tried, and SqlQuerySource records which path supplied the text. When
        /// the fallback also gives nothing, both SqlQueryString and SqlQuerySource are left unset.
        /// </summary>
        private static void ExtractSqlQuery(ReportDocument crystalReport, CrystalImportResult result) // Named QUERY value in the Advanced DB. For SQL Sources.
        {
            try
            {
                string linkOptionsUsed;
                string query = crystalReport.ReportClientDocument.RowsetController.GetSQLStatement(null, out linkOptionsUsed);
                if (!string.IsNullOrWhiteSpace(query))
                {
                    result.SqlQueryString = query.Trim();
                }
            }
            catch (Exception ex)
            {
                result.SqlQueryError = ex.Message;
            }

            if (string.IsNullOrWhiteSpace(result.SqlQueryString))
            {
                string fallbackQuery = BuildFallbackAdvancedQuery(result);
                if (!string.IsNullOrWhiteSpace(fallbackQuery))
                {
                    result.SqlQueryString = fallbackQuery;
                    // "crystal_command" marks a query that is just the single command table's own
                    // SQL text.
                    result.SqlQuerySource = IsSingleCommandQuery(result) ? "crystal_command" : "generated_from_report_fields";
                }
            }
            else if (!string.IsNullOrWhiteSpace(result.SqlQueryString))
            {
                result.SqlQuerySource = "crystal_rowset_controller";
            }
        }

        /// <summary>
        /// Builds a SELECT from the collected fields, tables and links, or returns null when there
        /// are no tables, no fields, or no field can be matched to a table. A single command table
        /// returns its own SQL instead. Otherwise each matched field becomes a column read through
        /// its table alias, the tables are widened and ordered by their links, and each table after
        /// the first is joined on one link, or cross joined when it has none.
        /// </summary>
        private static string BuildFallbackAdvancedQuery(CrystalImportResult result)
        {
            if (result.Tables.Count == 0 || result.Fields.Count == 0)
            {
                return null;
            }

            if (IsSingleCommandQuery(result))
            {
                CrystalTableInfo commandTable = result.Tables.First(table => !string.IsNullOrWhiteSpace(table.CommandText));
                return TrimSqlTerminator(commandTable.CommandText);
            }

            // Each table is found both by QualifiedName and by TableName, e.g. "Sales.dbo.Orders"
            // and "dbo.Orders". Tables with a blank QualifiedName are left out completely, and
            // when two tables share a key the first one is kept.
            Dictionary<string, CrystalTableInfo> tableByQualifiedName = result.Tables
                .Where(table => !string.IsNullOrWhiteSpace(table.QualifiedName))
                .SelectMany(table => new[]
                {
                    new { Key = table.QualifiedName, Table = table },
                    new { Key = table.TableName, Table = table }
                })
                .Where(item => !string.IsNullOrWhiteSpace(item.Key))
                .GroupBy(item => item.Key, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(group => group.Key, group => group.First().Table, StringComparer.OrdinalIgnoreCase);

            Dictionary<string, CrystalTableInfo> tableByAlias = result.Tables
                .Where(table => !string.IsNullOrWhiteSpace(table.TableAlias))
                .GroupBy(table => table.TableAlias, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(group => group.Key, group => group.First(), StringComparer.OrdinalIgnoreCase);

            List<string> selectColumns = new List<string>();
            var usedAliases = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var outputNames = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

            foreach (CrystalFieldInfo field in result.Fields)
            {
                CrystalTableInfo table = FindTableForField(field, tableByQualifiedName, tableByAlias);
                if (table == null)
                {
                    continue;
                }

                // Only tables that give at least one column seed the FROM list.
                usedAliases.Add(table.TableAlias);
                // Two fields named "ID" from different tables become columns "ID" and "ID_2".
                string outputName = MakeUniqueOutputName(field.Field, outputNames);
                // E.g. "    [Orders].[Total] AS [Total]"; the four-space indent is part of the
                // generated text.
                selectColumns.Add("    " + QuoteIdentifier(table.TableAlias) + "." + QuoteIdentifier(field.Field) + " AS " + QuoteIdentifier(outputName));
            }

            if (selectColumns.Count == 0)
            {
                return null;
            }

            // Adds tables that lie on a link path between the selected ones, so that the joins can
            // reach every table.
            List<CrystalTableInfo> queryTables = ExpandFallbackQueryTables(
                result.Tables.Where(table => usedAliases.Contains(table.TableAlias)).ToList(),
                result.Tables,
                result.Links);
            if (queryTables.Count == 0)
            {
                return null;
            }

            System.Text.StringBuilder sql = new System.Text.StringBuilder();
            sql.AppendLine("SELECT");
            sql.AppendLine(string.Join("," + Environment.NewLine, selectColumns));

            // Ordering puts first the table with the most links, and then tables that already have
            // a link into those placed before them, so the loop below finds a link wherever one
            // exists.
            queryTables = OrderFallbackQueryTablesByLinks(queryTables, result.Links);
            sql.Append("FROM ");
            sql.Append(FormatTableReference(queryTables[0]));

            HashSet<string> joinedAliases = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { queryTables[0].TableAlias };
            for (int i = 1; i < queryTables.Count; i++)
            {
                CrystalTableInfo table = queryTables[i];
                CrystalLinkInfo link = FindLinkForTable(table, joinedAliases, result.Links);
                if (link == null)
                {
                    sql.AppendLine();
                    sql.Append("CROSS JOIN ");
                    sql.Append(FormatTableReference(table));
                }
                else
                {
                    // Example: a Left link from Orders to Customers. With Orders already joined,
                    // Customers is found as the destination and gets "LEFT JOIN"; with Customers
                    // first, Orders is found as the source and gets "RIGHT JOIN".
                    sql.AppendLine();
                    // A link found from its destination side joins its source table, so the side
                    // that keeps unmatched rows is the other one.
                    string joinSql = ConvertJoinTypeToSql(link.Type);
                    sql.Append(!StringComparer.OrdinalIgnoreCase.Equals(link.SourceTable, table.TableAlias) ? joinSql : joinSql == "LEFT JOIN" ? "RIGHT JOIN" : joinSql == "RIGHT JOIN" ? "LEFT JOIN" : joinSql);
                    sql.Append(" ");
                    sql.Append(FormatTableReference(table));
                    sql.Append(" ON ");
                    // The ON clause uses the link's own table names, which are the normalized
                    // Crystal references, and a single equality from the one link returned.
                    sql.Append(QuoteIdentifier(link.SourceTable));
                    sql.Append(".");
                    sql.Append(QuoteIdentifier(link.SourceField));
                    sql.Append(" = ");
                    sql.Append(QuoteIdentifier(link.DestinationTable));
                    sql.Append(".");
                    sql.Append(QuoteIdentifier(link.DestinationField));
                }

                // Adding the alias after each join lets later tables link to it.
                joinedAliases.Add(table.TableAlias);
            }

            return sql.ToString();
        }

        /// <summary>
        /// True only when there is exactly one table, it has command text, and every field with a
        /// qualified name starts with that table's alias, TableName or QualifiedName followed by
        /// ".". Null or blank fields, or a null field list, do not block the result.
        /// </summary>
        private static bool IsSingleCommandQuery(CrystalImportResult result)
        {
            if (result == null || result.Tables == null || result.Tables.Count != 1)
            {
                return false;
            }

            CrystalTableInfo commandTable = result.Tables.FirstOrDefault(table => !string.IsNullOrWhiteSpace(table.CommandText));
            if (commandTable == null)
            {
                return false;
            }

            return result.Fields == null || result.Fields.All(field =>
                field == null
                || string.IsNullOrWhiteSpace(field.QualifiedName)
                || field.QualifiedName.StartsWith(commandTable.TableAlias + ".", StringComparison.OrdinalIgnoreCase)
                || field.QualifiedName.StartsWith(commandTable.TableName + ".", StringComparison.OrdinalIgnoreCase)
                || field.QualifiedName.StartsWith(commandTable.QualifiedName + ".", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Returns the selected tables unchanged when there is at most one of them or no links.
        /// Otherwise it repeats passes over all links, adding the other end of any link that
        /// touches a known alias, until a pass adds nothing. For selected Orders and Regions with
        /// links Orders–Customers and Customers–Regions, Customers is added. The result keeps
        /// allTables order, not the order of the selection.
        /// </summary>
        private static List<CrystalTableInfo> ExpandFallbackQueryTables(
            List<CrystalTableInfo> selectedTables,
            List<CrystalTableInfo> allTables,
            List<CrystalLinkInfo> links)
        {
            // With a single table there is nothing to join, so links are not followed at all.
            if (selectedTables.Count <= 1 || links == null || links.Count == 0)
            {
                return selectedTables;
            }

            HashSet<string> aliases = new HashSet<string>(selectedTables.Where(table => !string.IsNullOrWhiteSpace(table.TableAlias)).Select(table => table.TableAlias), StringComparer.OrdinalIgnoreCase);
            bool added = true;
            while (added)
            {
                added = false;
                foreach (CrystalLinkInfo link in links)
                {
                    if (string.IsNullOrWhiteSpace(link.SourceTable) || string.IsNullOrWhiteSpace(link.DestinationTable))
                    {
                        continue;
                    }

                    if (aliases.Contains(link.SourceTable) && aliases.Add(link.DestinationTable))
                    {
                        added = true;
                    }

                    if (aliases.Contains(link.DestinationTable) && aliases.Add(link.SourceTable))
                    {
                        added = true;
                    }
                }
            }

            // Aliases added from links that match no table drop out here.
            return allTables.Where(table => aliases.Contains(table.TableAlias)).ToList();
        }

        /// <summary>
        /// Puts first the table touched by the most links, with ties going to the earlier table
        /// because the sort is stable. It then repeatedly takes the first remaining table that has
        /// a link to one already placed, or the first remaining table when none has. With tables A,
        /// B and C and links A–B and B–C, the order is B, A, C.
        /// </summary>
        private static List<CrystalTableInfo> OrderFallbackQueryTablesByLinks(List<CrystalTableInfo> tables, List<CrystalLinkInfo> links)
        {
            if (tables.Count <= 1 || links == null || links.Count == 0)
            {
                return tables;
            }

            List<CrystalTableInfo> remainingTables = new List<CrystalTableInfo>(tables);
            List<CrystalTableInfo> orderedTables = new List<CrystalTableInfo>();
            HashSet<string> joinedAliases = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            CrystalTableInfo first = remainingTables
                .OrderByDescending(table => links.Count(link => StringComparer.OrdinalIgnoreCase.Equals(link.SourceTable, table.TableAlias) || StringComparer.OrdinalIgnoreCase.Equals(link.DestinationTable, table.TableAlias)))
                .First();
            orderedTables.Add(first);
            joinedAliases.Add(first.TableAlias);
            remainingTables.Remove(first);

            while (remainingTables.Count > 0)
            {
                CrystalTableInfo next = remainingTables.FirstOrDefault(table => FindLinkForTable(table, joinedAliases, links) != null);
                if (next == null)
                {
                    // A table with no link into the placed set is still placed, and it later
                    // becomes a CROSS JOIN.
                    next = remainingTables[0];
                }

                orderedTables.Add(next);
                joinedAliases.Add(next.TableAlias);
                remainingTables.Remove(next);
            }

            return orderedTables;
        }

        /// <summary>
        /// First looks for a qualified-name key that is a prefix of the field's QualifiedName
        /// followed by ".", so "dbo.Orders.Total" matches "dbo.Orders" but not "dbo.Order". If none
        /// matches, the field's Table is looked up as an alias. Returns null when both fail, and
        /// the caller then drops the field.
        /// </summary>
        private static CrystalTableInfo FindTableForField(
            CrystalFieldInfo field,
            IDictionary<string, CrystalTableInfo> tableByQualifiedName,
            IDictionary<string, CrystalTableInfo> tableByAlias)
        {
            if (!string.IsNullOrWhiteSpace(field.QualifiedName))
            {
                foreach (KeyValuePair<string, CrystalTableInfo> item in tableByQualifiedName)
                {
                    if (field.QualifiedName.StartsWith(item.Key + ".", StringComparison.OrdinalIgnoreCase))
                    {
                        return item.Value;
                    }
                }
            }

            CrystalTableInfo table;
            if (!string.IsNullOrWhiteSpace(field.Table) && tableByAlias.TryGetValue(field.Table, out table))
            {
                return table;
            }

            return null;
        }

        /// <summary>
        /// Prefers a link whose destination is this table and whose source is already joined. Only
        /// when none exists does it take a link whose source is this table and whose destination is
        /// joined, and the join type is then mirrored by the caller.
        /// </summary>
        private static CrystalLinkInfo FindLinkForTable(CrystalTableInfo table, HashSet<string> joinedAliases, List<CrystalLinkInfo> links)
        {
            if (links == null)
            {
                return null;
            }

            return links.FirstOrDefault(link => StringComparer.OrdinalIgnoreCase.Equals(link.DestinationTable, table.TableAlias) && joinedAliases.Contains(link.SourceTable))
                ?? links.FirstOrDefault(link => StringComparer.OrdinalIgnoreCase.Equals(link.SourceTable, table.TableAlias) && joinedAliases.Contains(link.DestinationTable));
        }

        /// <summary>
        /// A command table becomes a derived table, "(SELECT ...) AS [Alias]". Any other table uses
        /// its qualified name, or its TableName when that is blank, so "Sales.dbo.Orders" becomes
        /// "[dbo].[Orders] AS [Orders]".
        /// </summary>
        private static string FormatTableReference(CrystalTableInfo table)
        {
            if (!string.IsNullOrWhiteSpace(table.CommandText))
            {
                return "(" + TrimSqlTerminator(table.CommandText) + ") AS " + QuoteIdentifier(table.TableAlias);
            }

            return QuoteSelectedConnectionObjectName(string.IsNullOrWhiteSpace(table.QualifiedName) ? table.TableName : table.QualifiedName)
                + " AS " + QuoteIdentifier(table.TableAlias);
        }

        /// <summary>
        /// Null gives an empty string, and " SELECT 1; " gives "SELECT 1", so command text can be
        /// wrapped in parentheses.
        /// </summary>
        private static string TrimSqlTerminator(string sql)
        {
            return (sql ?? "").Trim().TrimEnd(';').Trim();
        }

        /// <summary>
        /// Trims and uppercases the type name before matching, so "Left", "LeftOuter" and "left
        /// outer" all give "LEFT JOIN". "Equal", null and any name not listed fall through to
        /// "INNER JOIN".
        /// </summary>
        private static string ConvertJoinTypeToSql(string joinType)
        {
            switch ((joinType ?? "").Trim().ToUpperInvariant())
            {
                case "LEFT":
                case "LEFTOUTER":
                case "LEFT OUTER":
                    return "LEFT JOIN";
                case "RIGHT":
                case "RIGHTOUTER":
                case "RIGHT OUTER":
                    return "RIGHT JOIN";
                case "FULL":
                case "FULLOUTER":
                case "FULL OUTER":
                    return "FULL JOIN";
                default:
                    return "INNER JOIN";
            }
        }

        /// <summary>
        /// Counts names in the shared dictionary, whose comparer ignores case. The first "ID" stays
        /// "ID", the second becomes "ID_2" and the third "ID_3". A blank name counts as "Column".
        /// </summary>
        private static string MakeUniqueOutputName(string name, IDictionary<string, int> outputNames)
        {
            string baseName = string.IsNullOrWhiteSpace(name) ? "Column" : name.Trim();
            int count;
            if (!outputNames.TryGetValue(baseName, out count))
            {
                outputNames[baseName] = 1;
                return baseName;
            }

            count++;
            outputNames[baseName] = count;
            return baseName + "_" + count.ToString(CultureInfo.InvariantCulture);
        }

        private static string QuoteQualifiedName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return "";
            }

            return string.Join(".", name.Split('.').Select(QuoteIdentifier));
        }

        /// <summary>
        /// Empty parts are dropped before counting, and only the first part is removed, so three
        /// parts keep two and four parts keep three. "Sales.dbo.Orders" gives "[dbo].[Orders]", and
        /// a blank name gives an empty string.
        /// </summary>
        private static string QuoteSelectedConnectionObjectName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return "";
            }

            List<string> nameParts = name.Split('.').Where(part => !string.IsNullOrWhiteSpace(part)).ToList();
            if (nameParts.Count >= 3)
            {
                // Database Explorer Tables are normally relative to the selected schema/database.
                nameParts = nameParts.Skip(1).ToList();
            }

            return string.Join(".", nameParts.Select(QuoteIdentifier));
        }

        /// <summary>
        /// A blank name gives "[]". A name already wrapped in brackets is kept as is; any other is
        /// trimmed and bracketed with "]" doubled, so "a]b" gives "[a]]b]".
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return "[]";
            }

            string trimmed = name.Trim();
            if (trimmed.StartsWith("[", StringComparison.Ordinal) && trimmed.EndsWith("]", StringComparison.Ordinal))
            {
                return trimmed;
            }

            return "[" + trimmed.Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Names are compared with ==, which is exact and case-sensitive. The link loop checks only
        /// the source side, so a table that appears only as a link's destination and has no used
        /// field returns false.
        /// </summary>
        private static bool CheckTableUse(CrystalDecisions.CrystalReports.Engine.Table table, ReportDocument crystalReport)
        {
            // Check to see if the table is used within the Report by counting up the number of columns in the report being sourced from this table.
            // Given we don't allow a column choice we need to see if at least one column in the table is used or at least one link is sourced from this table.
            for (int i = 0; i < table.Fields.Count; i++)
            {
                if (table.Fields[i].UseCount > 0)
                {
                    return true;
                }
            }

            for (int i = 0; i < crystalReport.Database.Links.Count; i++)
            {
                // Names are compared exactly, with case.
                if (crystalReport.Database.Links[i].SourceTable.Name == table.Name)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Same two tests as CheckTableUse, applied to the link's destination table and compared
        /// with ==.
        /// </summary>
        private static bool CheckLinkUse(CrystalDecisions.CrystalReports.Engine.TableLink link, ReportDocument crystalReport)
        {
            // Check to see if the link is used within the Report by counting up the number of columns in the destination table used within the Report.
            // Given we don't allow a column choice we need to see if at least one column in the table is used.
            for (int i = 0; i < link.DestinationTable.Fields.Count; i++)
            {
                if (link.DestinationTable.Fields[i].UseCount > 0)
                {
                    return true;
                }
            }

            // If the destination table in the join itself isn't used in the report, check if it's used elsewhere in the report as the
            // source of a join: This will only make a difference if this link is an "Advanced" link and has multiple join conditions within it.
            // Given we can't edit the grid to remove these complex links, if the destination table is used in any link in the report, we can't remove it.
            for (int i = 0; i < crystalReport.Database.Links.Count; i++)
            {
                if (crystalReport.Database.Links[i].SourceTable.Name == link.DestinationTable.Name)
                {
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Turns a Crystal link's join type into the strings ConvertJoinTypeToSql reads. For an
        /// Equal link it also asks the client document, through dynamic binding, for the link at
        /// the same index, and returns "Full" when that link's JoinType equals 3. Any failure in
        /// that lookup, or a null client document, falls back to "Equal". Kinds without a case
        /// return the enum name.
        /// </summary>
        private static string ConvertJoinType(CrystalDecisions.CrystalReports.Engine.TableLink crystalLink, dynamic rptClientDoc, int index)
        {
            switch(crystalLink.JoinType)
            {
                case LinkJoinType.Equal:
                    if (rptClientDoc != null)
                    {
                        try
                        {
                            return rptClientDoc.Database.TableLinks[index].JoinType == 3 ? "Full" : "Equal";
                        }
                        catch { }
                    }
                    return "Equal";
                case LinkJoinType.LeftOuter:
                    return "Left";
                case LinkJoinType.RightOuter:
                    return "Right";
                default:
                    return Convert.ToString(crystalLink.JoinType);
            }
        }

        /// <summary>
        /// Returns null when reading the client document throws, and ConvertJoinType then skips its
        /// client-document check.
        /// </summary>
        private static object TryGetReportClientDocument(ReportDocument crystalReport)
        {
            try
            {
                return crystalReport.ReportClientDocument;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Reads the qualified name of the table at the same index from the client document's
        /// database controller. Any exception switches to the engine table's values.
        /// </summary>
        private static string GetCrystalTableQualifiedName(ReportDocument crystalReport, int index)
        {
            try
            {
                return ((ISCRDatabase)((ISCRDatabaseController)crystalReport.ReportClientDocument.DatabaseController).Database).Tables[index].QualifiedName;
            }
            catch
            {
                // Fall back to the table's location, or its name when no location is set.
                CrystalDecisions.CrystalReports.Engine.Table table = crystalReport.Database.Tables[index];
                if (!string.IsNullOrWhiteSpace(table.Location))
                {
                    return table.Location;
                }

                return table.Name;
            }
        }

        /// <summary>
        /// Returns null for a table that is not a command table and an empty string when the lookup
        /// throws; both count as blank in every later IsNullOrWhiteSpace test.
        /// </summary>
        private static string GetCrystalCommandText(ReportDocument crystalReport, int index)
        {
            try
            {
                ISCRCommandTable commandTable = ((ISCRDatabase)((ISCRDatabaseController)crystalReport.ReportClientDocument.DatabaseController).Database).Tables[index] as ISCRCommandTable;
                return commandTable == null ? null : commandTable.CommandText;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Three or more parts keep the last two as schema and table; two parts are used as they
        /// are. With fewer, the whole input is the table and Schema stays null. "Sales.dbo.Orders"
        /// and "dbo.Orders" both give dbo and Orders.
        /// </summary>
        private static TableParts SplitQualifiedTableName(string qualifiedName)
        {
            string[] parts = (qualifiedName ?? "").Split('.').Where(part => !string.IsNullOrWhiteSpace(part)).ToArray();
            if (parts.Length >= 3)
            {
                return new TableParts
                {
                    Schema = parts[parts.Length - 2],
                    Table = parts[parts.Length - 1]
                };
            }

            if (parts.Length == 2)
            {
                return new TableParts
                {
                    Schema = parts[0],
                    Table = parts[1]
                };
            }

            return new TableParts { Table = qualifiedName };
        }

        /// <summary>
        /// Gives "schema.table" when both parts are set, or the table alone when the schema is
        /// missing.
        /// </summary>
        private static string BuildSelectedConnectionObjectName(TableParts tableParts)
        {
            if (!string.IsNullOrWhiteSpace(tableParts.Schema) && !string.IsNullOrWhiteSpace(tableParts.Table))
            {
                return tableParts.Schema + "." + tableParts.Table;
            }

            return tableParts.Table;
        }

        /// <summary>
        /// Keeps only the last part of names with three or more parts, so "Sales.dbo.Orders" gives
        /// "Orders", while "dbo.Orders" comes back unchanged.
        /// </summary>
        private static string NormalizeCrystalTableReference(string tableReference)
        {
            string[] parts = (tableReference ?? "").Split('.').Where(part => !string.IsNullOrWhiteSpace(part)).ToArray();
            if (parts.Length >= 3)
            {
                return parts[parts.Length - 1];
            }

            return tableReference;
        }

        /// <summary>
        /// True for three or more non-blank dot parts, e.g. "Sales.dbo.Orders"; null or blank gives
        /// false.
        /// </summary>
        private static bool IsFullyQualifiedSqlObjectName(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return false;
            }

            return value.Split('.').Where(part => !string.IsNullOrWhiteSpace(part)).Count() >= 3;
        }

        /// <summary>
        /// Schema and table parts of a split name; Schema is null for a single-part name.
        /// </summary>
        private struct TableParts
        {
            public string Schema;
            public string Table;
        }

        /// <summary>
        /// Strips braces, turns square brackets into parentheses and double quotes into single
        /// quotes, so {Orders.Region} = "West" becomes Orders.Region = 'West'. It then rewrites
        /// lowercase isnull( calls and Date ( calls. The replacements work on plain text, so quoted
        /// strings are changed as well.
        /// </summary>
        private static string ConvertToXtraReportSyntax(string value)
        {
            value = value.Replace("{", "");
            value = value.Replace("}", "");
            value = value.Replace("[", "(");
            value = value.Replace("]", ")");
            value = value.Replace("\"", "'");

            // Each pass rewrites the first isnull( call into "x IS NULL". A pass that changes
            // nothing (a nested call or one without its ")") ends the loop, leaving that call as written.
            string previousValue = null;
            while (value.Contains("isnull(") && value != previousValue)
            {
                previousValue = value;
                value = ConvertIsNulls(value);
            }

            // The cap of 51 passes stops the loop when ConvertDates cannot parse a "Date (" and
            // returns the text unchanged, which would otherwise repeat forever.
            for (int i = 0; value.Contains("Date (") && i <= 50; i++)
            {
                value = ConvertDates(value);
            }

            return value;
        }

        private static string ConvertDates(string filterValue)
        {
            try
            {
                // Only the first three comma parts after "Date (" are used, the third up to its ")". Any parse error leaves
                // the text unchanged.
                string[] dateParts = filterValue.Split(new string[] { "Date (" }, StringSplitOptions.None)[1].Split(',');
                dateParts[2] = dateParts[2].Split(')')[0];
                // Trace: in "x >= Date (Y, M, D)" the parts are "Y", " M" and " D", so "Date (Y,
                // M, D)" is replaced by "'Y-M-D'". Replace changes every identical occurrence, not
                // only the first.
                filterValue = filterValue.Replace("Date (" + dateParts[0] + "," + dateParts[1] + "," + dateParts[2].Replace(")", "") + ")",
                    "'" + dateParts[0].Trim() + "-" + dateParts[1].Trim() + "-" + dateParts[2].Replace(")", "").Trim() + "'");
            }
            catch
            {
            }

            return filterValue;
        }

        /// <summary>
        /// Takes the text between the first "isnull(" and the next ")" and replaces every
        /// "isnull(X)" with "X IS NULL", so "isnull(Orders.Region)" becomes "Orders.Region IS
        /// NULL". Any exception returns the text unchanged.
        /// </summary>
        private static string ConvertIsNulls(string filterValue)
        {
            try
            {
                string nullField = filterValue.Split(new string[] { "isnull(" }, StringSplitOptions.None)[1].Split(')')[0];
                filterValue = filterValue.Replace("isnull(" + nullField + ")", nullField + " IS NULL");
            }
            catch
            {
            }

            return filterValue;
        }
    }
}
