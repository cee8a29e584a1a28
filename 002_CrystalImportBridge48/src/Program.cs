/*
 * Converts a Crystal report into a JSON description and, when asked, into a sanitized report
 * layout file. Main parses "/key:value" arguments, gets the report data from
 * CrystalReportExtractor and, if /layoutOut is given, runs ReportsImport.exe inside this process
 * and rewrites its XML output. The rewrite also fills layout XML for matching subreports in the
 * same result object before that object is serialized. An assembly resolver registered at startup
 * loads dependencies from the program's own directory. Exit code 0 means the JSON was written; any
 * exception before that goes to stderr and gives exit code 1.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;

namespace CrystalImportBridge_4_8
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            try
            {
                // Registered before any Crystal or ReportsImport type is touched, so their
                // dependencies can be found beside this executable rather than only in the usual
                // probing paths.
                AppDomain.CurrentDomain.AssemblyResolve += ResolveFromHelperDirectory;
                Dictionary<string, string> options = ParseArgs(args);
                string inputFile;
                if (!options.TryGetValue("/in", out inputFile) || string.IsNullOrWhiteSpace(inputFile))
                {
                    throw new ArgumentException("Missing required /in argument.");
                }

                // Made absolute so the paths reported in errors, and the /in path handed to
                // ReportsImport, don't depend on the working directory.
                inputFile = Path.GetFullPath(inputFile);
                if (!File.Exists(inputFile))
                {
                    throw new FileNotFoundException("Input Crystal report was not found.", inputFile);
                }

                CrystalImportResult result = CrystalReportExtractor.Extract(inputFile);

                string layoutOutput;
                if (options.TryGetValue("/layoutOut", out layoutOutput) && !string.IsNullOrWhiteSpace(layoutOutput))
                {
                    string reportsImport;
                    if (!options.TryGetValue("/reportsImport", out reportsImport) || string.IsNullOrWhiteSpace(reportsImport))
                    {
                        reportsImport = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportsImport.exe");
                    }

                    result.LayoutOutputPath = Path.GetFullPath(layoutOutput);
                    // A layout failure is recorded in the result instead of being thrown, so the
                    // extracted report data is still written and the exit code stays 0.
                    try
                    {
                        RunReportsImport(reportsImport, inputFile, result.LayoutOutputPath);
                        SanitizeReportsImportLayout(result.LayoutOutputPath, result);
                        result.LayoutImportSucceeded = true;
                    }
                    catch (Exception exception)
                    {
                        result.LayoutImportSucceeded = false;
                        result.LayoutImportError = exception.ToString();
                    }
                }

                // The serializer's default length limit is lifted because the result can hold
                // whole layout XML documents for the report and its subreports.
                JavaScriptSerializer serializer = new JavaScriptSerializer { MaxJsonLength = int.MaxValue };
                string json = serializer.Serialize(result);

                string outputFile;
                if (options.TryGetValue("/out", out outputFile) && !string.IsNullOrWhiteSpace(outputFile))
                {
                    outputFile = Path.GetFullPath(outputFile);
                    Directory.CreateDirectory(Path.GetDirectoryName(outputFile));
                    File.WriteAllText(outputFile, json);
                }
                else
                {
                    Console.OutputEncoding = Encoding.UTF8;
                    Console.WriteLine(json);
                }

                return 0;
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(exception);
                return 1;
            }
        }

        /// <summary>
        /// Splits each argument at its first colon only, so "/in:C:\r\a.rpt" gives key "/in" and
        /// value "C:\r\a.rpt". Arguments without a colon are ignored, keys are case-insensitive, a
        /// repeated key keeps its last value, and quotes are trimmed from both ends of the value.
        /// </summary>
        private static Dictionary<string, string> ParseArgs(IEnumerable<string> args)
        {
            Dictionary<string, string> options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string arg in args)
            {
                string[] parts = arg.Split(new[] { ':' }, 2);
                if (parts.Length == 2)
                {
                    options[parts[0]] = parts[1].Trim('"');
                }
            }

            return options;
        }

        /// <summary>
        /// Runs ReportsImport.exe by loading it as an assembly and calling its entry point in this
        /// process, passing "/in:" and "/out:" arguments when the entry point takes parameters.
        /// Console output is captured into string writers for the duration of the call so it can go
        /// into error messages. The entry point's return value isn't inspected; success is judged
        /// only by the output file existing afterwards.
        /// </summary>
        private static void RunReportsImport(string reportsImport, string inputFile, string outputFile)
        {
            reportsImport = Path.GetFullPath(reportsImport);
            if (!File.Exists(reportsImport))
            {
                throw new FileNotFoundException("ReportsImport.exe was not found.", reportsImport);
            }

            string outputDirectory = Path.GetDirectoryName(outputFile);
            Directory.CreateDirectory(outputDirectory);

            StringWriter stdout = new StringWriter();
            StringWriter stderr = new StringWriter();
            TextWriter originalOut = Console.Out;
            TextWriter originalError = Console.Error;
            try
            {
                Console.SetOut(stdout);
                Console.SetError(stderr);

                Assembly assembly = Assembly.LoadFrom(reportsImport);
                MethodInfo entryPoint = assembly.EntryPoint;
                if (entryPoint == null)
                {
                    throw new InvalidOperationException("ReportsImport.exe does not have an entry point.");
                }

                // A parameterless Main must be invoked with null arguments, while Main(string[])
                // needs the string array wrapped as the single element of the object array.
                object[] invokeArgs = entryPoint.GetParameters().Length == 0
                    ? null
                    : new object[] { new[] { "/in:" + inputFile, "/out:" + outputFile } };
                entryPoint.Invoke(null, invokeArgs);
            }
            catch (TargetInvocationException exception)
            {
                // The wrapper exception from reflection is replaced by one carrying the captured
                // stdout and stderr text, with the tool's own exception as the inner exception.
                throw new InvalidOperationException(
                    "ReportsImport.exe failed." + Environment.NewLine + stdout + Environment.NewLine + stderr,
                    exception.InnerException ?? exception);
            }
            finally
            {
                // Restored in finally so this program's later JSON output or error output isn't
                // swallowed by the capture writers.
                Console.SetOut(originalOut);
                Console.SetError(originalError);
            }

            if (!File.Exists(outputFile))
            {
                throw new InvalidOperationException(
                    "ReportsImport.exe did not create the expected output file." + Environment.NewLine + stdout + Environment.NewLine + stderr);
            }
        }

        /// <summary>
        /// A missing or blank output path is silently skipped; the file is only overwritten when
        /// sanitizing produced non-blank text.
        /// </summary>
        private static void SanitizeReportsImportLayout(string outputFile, CrystalImportResult importResult = null)
        {
            if (string.IsNullOrWhiteSpace(outputFile) || !File.Exists(outputFile))
            {
                return;
            }

            string xmlText = File.ReadAllText(outputFile, Encoding.UTF8);
            string sanitized = SanitizeReportsImportLayoutXml(xmlText, outputFile, importResult);
            if (!string.IsNullOrWhiteSpace(sanitized))
            {
                File.WriteAllText(outputFile, sanitized, Encoding.UTF8);
            }
        }

        /// <summary>
        /// Parses the layout, lets matching subreports take their own converted layouts, then
        /// strips data-source and parameter content. Last, it rebuilds a single ObjectStorage
        /// entry.
        /// </summary>
        private static string SanitizeReportsImportLayoutXml(string xmlText, string sourceFile = null, CrystalImportResult importResult = null)
        {
            if (string.IsNullOrWhiteSpace(xmlText))
            {
                return xmlText;
            }

            // Text before the first '<' is dropped so XDocument.Parse can read output that starts
            // with stray characters; text without any '<' is parsed unchanged.
            int firstTag = xmlText.IndexOf('<');
            if (firstTag > 0)
            {
                xmlText = xmlText.Substring(firstTag);
            }

            XDocument document = XDocument.Parse(xmlText, LoadOptions.PreserveWhitespace);
            XElement root = document.Root;
            if (root == null)
            {
                return xmlText;
            }

            // Must run before RemoveExternalSubreportSources, which deletes the ReportSourceUrl
            // attributes this step uses to find each subreport's converted file.
            CaptureConvertedSubreportLayouts(root, sourceFile, importResult);

            // Imported layout must not carry the legacy Crystal parameter catalog
            // or component store into DevExpress.
            RemoveElement(root, "Parameters");
            RemoveElement(root, "ComponentStorage");

            RemoveExternalSubreportSources(root);

            RewriteSelectQueryDataMembers(root);

            RemoveReportsImportDataSourceReferences(root);
            RemoveReportsImportDataSourceAttributes(root);
            ForceVdmObjectStorage(root);

            // XDocument.ToString leaves out the XML declaration, so it is written back by hand,
            // with a UTF-8 declaration when the input had none.
            string declaration = document.Declaration == null
                ? "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + Environment.NewLine
                : document.Declaration.ToString() + Environment.NewLine;
            return declaration + document.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// For every element carrying a ReportSourceUrl, finds the matching subreport entry and
        /// stores that subreport's converted file, sanitized by the same routine, as its LayoutXml.
        /// The call recurses with the subreport as the result argument, so a nested subreport is
        /// handled the same way. A read or parse failure stays with that one subreport as
        /// LayoutImportError and doesn't stop the others.
        /// </summary>
        private static void CaptureConvertedSubreportLayouts(XElement root, string sourceFile, CrystalImportResult importResult)
        {
            if (importResult == null || importResult.SubReports == null || importResult.SubReports.Count == 0)
            {
                return;
            }

            foreach (XElement element in root.DescendantsAndSelf().Where(item => item.Attribute("ReportSourceUrl") != null).ToList())
            {
                string controlName = element.Attribute("Name")?.Value;
                string sourceUrl = element.Attribute("ReportSourceUrl")?.Value;
                if (string.IsNullOrWhiteSpace(sourceUrl))
                {
                    continue;
                }

                CrystalSubreportInfo subreport = FindSubreportImportInfo(importResult, controlName, sourceUrl);
                if (subreport == null)
                {
                    continue;
                }

                if (!string.IsNullOrWhiteSpace(controlName))
                {
                    // The layout's control name is stored on the entry, so a later lookup by
                    // control name finds this same entry.
                    subreport.ControlName = controlName;
                }

                string convertedPath = ResolveReportSourcePath(sourceUrl, sourceFile);
                if (!File.Exists(convertedPath))
                {
                    continue;
                }

                try
                {
                    subreport.LayoutXml = SanitizeReportsImportLayoutXml(File.ReadAllText(convertedPath, Encoding.UTF8), convertedPath, subreport);
                }
                catch (Exception exception)
                {
                    subreport.LayoutImportError = exception.Message;
                }
            }
        }

        private static CrystalSubreportInfo FindSubreportImportInfo(CrystalImportResult importResult, string controlName, string reportSourceUrl)
        {
            // For example, URL "sub\Sub_Orders.repx" gives "Sub_Orders"; with ReportNames "Orders"
            // and "Order" and no exact match, both are contained and "Orders" wins as the longer.
            string sourceName = Path.GetFileNameWithoutExtension(reportSourceUrl ?? "");
            // Matching by control name is tried first; only if none matches is the file name
            // tried, first exactly and then as a substring, the longest contained name first. An empty
            // ReportName matches any non-empty file name through IndexOf returning 0.
            return importResult.SubReports.FirstOrDefault(subreport =>
                    !string.IsNullOrWhiteSpace(controlName)
                    && StringComparer.OrdinalIgnoreCase.Equals(subreport.ControlName, controlName))
                ?? importResult.SubReports.FirstOrDefault(subreport =>
                    !string.IsNullOrWhiteSpace(sourceName)
                    && StringComparer.OrdinalIgnoreCase.Equals(subreport.ReportName, sourceName))
                ?? importResult.SubReports.Where(subreport =>
                    !string.IsNullOrWhiteSpace(sourceName)
                    && sourceName.IndexOf(subreport.ReportName ?? "", StringComparison.OrdinalIgnoreCase) >= 0)
                    .OrderByDescending(subreport => (subreport.ReportName ?? "").Length)
                    .FirstOrDefault();
        }

        /// <summary>
        /// A rooted URL is returned unchanged; a relative one is resolved against the referring
        /// file's directory, so "sub\a.repx" from "C:\out\main.repx" becomes "C:\out\sub\a.repx".
        /// Without a referring file, the program directory is used.
        /// </summary>
        private static string ResolveReportSourcePath(string reportSourceUrl, string sourceFile)
        {
            if (Path.IsPathRooted(reportSourceUrl))
            {
                return reportSourceUrl;
            }

            string baseDirectory = !string.IsNullOrWhiteSpace(sourceFile)
                ? Path.GetDirectoryName(sourceFile)
                : AppDomain.CurrentDomain.BaseDirectory;
            return Path.GetFullPath(Path.Combine(baseDirectory ?? AppDomain.CurrentDomain.BaseDirectory, reportSourceUrl));
        }

        /// <summary>
        /// Removes only direct children of the root with that name, not deeper matches; ToList
        /// fixes the set first so removing doesn't disturb the enumeration.
        /// </summary>
        private static void RemoveElement(XElement root, string elementName)
        {
            foreach (XElement element in root.Elements(elementName).ToList())
            {
                element.Remove();
            }
        }

        /// <summary>
        /// Any DataMember whose trimmed value starts with "selectQuery", in any case, becomes
        /// "Details"; for example " selectQuery_1" is rewritten. Changing values leaves the
        /// attribute set alone, so no ToList copy is needed here.
        /// </summary>
        private static void RewriteSelectQueryDataMembers(XElement root)
        {
            foreach (XAttribute attribute in root.DescendantsAndSelf().Attributes("DataMember"))
            {
                string value = attribute.Value ?? "";
                if (value.Trim().StartsWith("selectQuery", StringComparison.OrdinalIgnoreCase))
                {
                    attribute.Value = "Details";
                }
            }
        }

        private static void RemoveExternalSubreportSources(XElement root)
        {
            foreach (XAttribute attribute in root.DescendantsAndSelf().Attributes("ReportSourceUrl").ToList())
            {
                attribute.Remove();
            }
        }

        /// <summary>
        /// Deletes attributes by their value, whatever their name: any value containing one of the
        /// three markers, in any case, goes.
        /// </summary>
        private static void RemoveReportsImportDataSourceReferences(XElement root)
        {
            foreach (XElement element in root.DescendantsAndSelf())
            {
                foreach (XAttribute attribute in element.Attributes().ToList())
                {
                    string value = attribute.Value ?? "";
                    if (value.IndexOf("DevExpress.DataAccess.", StringComparison.OrdinalIgnoreCase) >= 0
                        || value.IndexOf("SqlDataSource", StringComparison.OrdinalIgnoreCase) >= 0
                        || value.IndexOf("ConnectionName", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        attribute.Remove();
                    }
                }
            }
        }

        /// <summary>
        /// Complements the value-based pass above by deleting DataSource and DataSourceSerializable
        /// attributes by name on every element.
        /// </summary>
        private static void RemoveReportsImportDataSourceAttributes(XElement root)
        {
            foreach (XAttribute attribute in root.DescendantsAndSelf().Attributes().ToList())
            {
                string name = attribute.Name.LocalName;
                if (name.Equals("DataSource", StringComparison.OrdinalIgnoreCase)
                    || name.Equals("DataSourceSerializable", StringComparison.OrdinalIgnoreCase))
                {
                    attribute.Remove();
                }
            }
        }

        private static void ForceVdmObjectStorage(XElement root)
        {
            foreach (XElement element in root.Elements("ObjectStorage").ToList())
            {
                element.Remove();
            }

            string sourceVersion = root.Attribute("SerializerVersion")?.Value ?? "";
            string osAssemblyFragment = "DevExpress.XtraReports.v25.2";
            string[] parts = sourceVersion.Split('.').Take(2).ToArray();
            int unused;
            if (parts.Length == 2
                && int.TryParse(parts[0], out unused)
                && int.TryParse(parts[1], out unused))
            {
                osAssemblyFragment = "DevExpress.XtraReports.v" + parts[0] + "." + parts[1];
            }

            root.Add(new XElement("ObjectStorage",
                new XElement("Item1",
                    new XAttribute("ObjectType", "DevExpress.XtraReports.Serialization.ObjectStorageInfo, " + osAssemblyFragment),
                    new XAttribute("Ref", "0"),
                    new XAttribute("Content", "~Xtra#NULL"),
                    new XAttribute("Type", "System.Data.DataSet"))));
        }

        private static string QuoteArg(string value)
        {
            return "\"" + value.Replace("\"", "\\\"") + "\"";
        }

        /// <summary>
        /// Returns an already loaded assembly with the same simple name, whatever its version, so a
        /// second copy isn't loaded. Otherwise it tries a .dll and then an .exe of that name in the
        /// program directory. Returning null lets the runtime report the load failure as usual.
        /// </summary>
        private static Assembly ResolveFromHelperDirectory(object sender, ResolveEventArgs args)
        {
            AssemblyName requested = new AssemblyName(args.Name);
            string simpleName = requested.Name;
            foreach (Assembly loaded in AppDomain.CurrentDomain.GetAssemblies())
            {
                AssemblyName assemblyName = loaded.GetName();
                if (StringComparer.OrdinalIgnoreCase.Equals(assemblyName.Name, simpleName))
                {
                    return loaded;
                }
            }

            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            string candidate = Path.Combine(baseDirectory, simpleName + ".dll");
            if (File.Exists(candidate))
            {
                return Assembly.LoadFrom(candidate);
            }

            candidate = Path.Combine(baseDirectory, simpleName + ".exe");
            return File.Exists(candidate) ? Assembly.LoadFrom(candidate) : null;
        }
    }
}
