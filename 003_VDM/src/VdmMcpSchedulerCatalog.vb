' Builds a registry of every scheduler setting that MCP tools may read or write, and maps each one
' to a record line in the native scheduler's saved text format, optionally at a "||"-separated
' position. The constructor saves a blank native job and a blank execution to a temporary file to
' capture template records. It then registers fields by reflecting over the native objects, so a
' missing property or a shorter record throws during construction. Once all fields exist, it
' probes the native XLSX options to learn which values RawDataMode overrides. Describe, Apply,
' ReadSettings, OptionEffects and ExportSummary then filter the same Fields map by scope, output
' and format to describe, write, read and audit a caller's record list.
Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpSchedulerCatalog

    ''' <summary>
    ''' These are all the export format names the catalog knows. SupportedFormats narrows them for
    ''' each output, and Describe rejects any name outside this list.
    ''' </summary>
    Friend Shared ReadOnly Formats As String() = {"XLSX", "XLS", "PDF", "CSV", "DOCX", "HTML", "MHT", "RTF", "Text", "Image"}
    ''' <summary>
    ''' These report components each own per-format export settings. CombinedExport is handled
    ''' separately because its settings are direct properties of the execution and it exports XLSX
    ''' only.
    ''' </summary>
    Friend Shared ReadOnly Outputs As String() = {"Details", "Summary", "Pivot", "Chart", "FinishedReport"}
    ''' <summary>
    ''' Holds the lines of a freshly saved blank job and blank execution. Add and AddAnalysis read
    ''' each field's default and segment count from these lines, so both must be filled before any
    ''' field is registered.
    ''' </summary>
    Friend ReadOnly JobTemplate, ExecutionTemplate As List(Of String)
    ''' <summary>
    ''' Keys take the form "scope:path", for example "execution:Details.XLSX.Enabled", and are
    ''' matched case-insensitively. The same path can therefore exist in both job and execution
    ''' scope, as EmailTo does.
    ''' </summary>
    Friend ReadOnly Fields As New Dictionary(Of String, VdmMcpSchedulerField)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Chart gets seven formats including Image, and CombinedExport gets only XLSX. Every other
    ''' value, including Nothing or an unknown name, gets the nine formats without Image; for
    ''' example, "Summary" yields XLSX, XLS, PDF, CSV, DOCX, HTML, MHT, RTF and Text.
    ''' </summary>
    Friend Shared Function SupportedFormats(output As String) As String()
        If String.Equals(output, "CombinedExport", StringComparison.OrdinalIgnoreCase) Then Return {"XLSX"}
        If String.Equals(output, "Chart", StringComparison.OrdinalIgnoreCase) Then Return {"XLSX", "XLS", "PDF", "DOCX", "HTML", "MHT", "Image"}
        Return Formats.Where(Function(item) item <> "Image").ToArray
    End Function

    ''' <summary>
    ''' CaptureRawDataEffects fills this once. It maps an XLSX option's property name, then the
    ''' configured value as text, to the value the option reads after RawDataMode is switched on.
    ''' Only values that change get an entry.
    ''' </summary>
    Private ReadOnly rawDataEffects As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.Ordinal)

    ''' <summary>
    ''' Order matters here. The templates are captured first because every Add reads its defaults
    ''' from them, and CaptureRawDataEffects runs last because it looks up the registered Details
    ''' RawDataMode field.
    ''' </summary>
    Friend Sub New()
        ' A GUID in "N" form gives each catalog its own temporary file name.
        Dim tempFile = Path.Combine(Path.GetTempPath, "VDM-MCP-Job-" & Guid.NewGuid.ToString("N") & ".vdmj")
        Dim job = New SchedulerJob With {.Name = tempFile}, execution = New SchedulerExecution
        Try
            ' Save takes no path here, so the job's Name is what directs the save to the temporary
            ' file read on the next line.
            job.Save()
            JobTemplate = File.ReadAllLines(tempFile).ToList
            ' Emptying the file before the execution save means the lines read next come only from
            ' that save.
            File.WriteAllText(tempFile, "")
            execution.Save(tempFile)
            ' The start and end marker lines wrap the execution block and are not setting records,
            ' so they are dropped.
            ExecutionTemplate = File.ReadAllLines(tempFile).
                Where(Function(line) line <> "!!StartSchedulerExecution!!" AndAlso line <> "!!EndSchedulerExecution!!").ToList
        Finally
            ' This runs even when a save or read throws, so the temporary file is removed while
            ' the exception still makes construction fail.
            If File.Exists(tempFile) Then File.Delete(tempFile)
        End Try
        ' Index -1 means the field owns the whole record value. MailBody and MailSubject are
        ' stored under the records EmailBody and EmailSubject; the other names are stored under
        ' themselves.
        For Each item In {"SendMasterEmail", "Email", "EmailTo", "EmailCC", "MailBody", "MailSubject"}
            Add("job", item, If(item = "MailBody", "EmailBody", If(item = "MailSubject", "EmailSubject", item)), -1, job, item)
        Next
        Add("job", "AIAnalysis", "JobAIAnalysis", -1, job, "AIAnalysis")
        AddAnalysis("job", "JobAnalysisBridgitSettings", job.AnalysisBridgitSettings)
        ' These are the execution-level fields. Here EmailTo and EmailCC map to the records MailTo
        ' and MailCC, while MailSubject and MailBody keep their own names.
        For Each item In {"JobName", "Enabled", "ConnectionProfileName", "NoDataNoExport", "SeparateSession", "EmailOnSuccess", "SuccessEmailProfile",
                          "EmailOnFailure", "FailureEmailProfile", "EmailAttachments", "EmailAttachmentsProfile", "IncludeInJobEmail", "AttachFile",
                          "EmbedFR", "EmailTo", "EmailCC", "MailSubject", "MailBody"}
            Add("execution", item, If(item = "EmailTo", "MailTo", If(item = "EmailCC", "MailCC", item)),
                -1, execution, item)
        Next
        ' The execution's AIAnalysis record keeps its own name, whereas the job scope stores its
        ' AIAnalysis in JobAIAnalysis.
        Add("execution", "AIAnalysis", "AIAnalysis", -1, execution, "AIAnalysis")
        AddAnalysis("execution", "AnalysisBridgitSettings", execution.AnalysisBridgitSettings)

        ' Post-process, Insights and data storage settings are whole records named exactly like
        ' their paths.
        For Each item In {"EnableCommandPostProcess", "CommandText", "EnablePowerShellPostProcess", "PowerShellText",
                          "Insights", "InsightsDateLabel", "InsightsDataDuration", "InsightsDataLocation",
                          "DataStorage", "DataWarehouseDetails", "DataWarehouseDetailsAppend", "DataWarehouseDetailsConnection",
                          "DataWarehouseDetailsTable", "DataWarehouseSummary", "DataWarehouseSummaryAppend",
                          "DataWarehouseSummaryConnection", "DataWarehouseSummaryTable"}
            Add("execution", item, item, -1, execution, item)
        Next

        ' The view scope exposes only Enabled, with its type taken from a blank native view.
        Add("view", "Enabled", "Enabled", -1, New SchedulerView, "Enabled")
        For Each output In Outputs
            ' Each output name is also a property of the native execution, for example
            ' execution.Details, and that property holds the component's export settings.
            Dim export = execution.GetType.GetProperty(output).GetValue(execution)
            For Each item In {"Enabled", "FileName", "ExportLocation", "AddDateBefore", "AddDateAfter", "DateFormat", "DateValue",
                              "UsePreviewExport", "EnablePrint", "Printer"}
                ' A component type may lack some general properties, so missing ones are skipped
                ' here rather than letting Add throw. Records are named like "Details_FileName".
                If export.GetType.GetProperty(item) IsNot Nothing Then _
                    Add("execution", output & "." & item, output & "_" & item, -1, export, item, output)
            Next
            Dim xlsxExport = export.GetType.GetProperty("XLSX").GetValue(export)
            ' The XLSX record holds Enabled at segment 0 and the options after it, so option i of
            ' the list below sits at segment i+1. For example, AllowBandHeaderCellMerge is segment
            ' 1 and RawDataMode is segment 27 of "Details_XLSX".
            Add("execution", output & ".XLSX.Enabled", output & "_XLSX", 0, xlsxExport, "Enabled", output, "XLSX")
            Dim options = xlsxExport.GetType.GetProperty("Options").GetValue(xlsxExport)
            ' These names must follow the record's serialized order, because position alone
            ' identifies each value. Add throws if the template has too few segments for a name.
            Dim xlsxProperties = "AllowBandHeaderCellMerge,AllowCellMerge,AllowCombinedBandAndColumnHeaderCellMerge,AllowConditionalFormatting,AllowFixedColumnHeaderPanel,AllowFixedColumns,AllowGrouping,AllowHyperLinks,AllowLookupValues,AllowSortingAndFiltering,AllowSparklines,ApplyFormattingToEntireColumn,AutoCalcConditionalFormattingIconSetMinValue,BandedLayoutMode,CalcTotalSummaryOnCompositeRange,ExportHyperlinks,ExportMode,ExportType,FitToPrintedPageHeight,FitToPrintedPageWidth,GroupState,IgnoreErrors,LayoutMode,PageRange,RasterizationResolution,RasterizeImages,RawDataMode,RightToLeftDocument,SheetName,ShowBandHeaders,ShowColumnHeaders,ShowGridLines,ShowGroupSummaries,ShowPageTitle,ShowTotalSummaries,SummaryCountBlankCells,SuppressEmptyStrings,SuppressHyperlinkMaxCountWarning,SuppressMaxColumnsWarning,SuppressMaxRowsWarning,TextExportMode,UnboundExpressionExportMode".Split(","c)
            For index = 0 To xlsxProperties.Length - 1
                Add("execution", output & ".XLSX.Options." & xlsxProperties(index), output & "_XLSX", index + 1, options, xlsxProperties(index), output, "XLSX")
            Next

            ' The other supported formats use the same segment layout, with their name lists taken
            ' from FormatProperties. The variable named xlsx holds that format's Options object.
            For Each format As String In SupportedFormats(output).Where(Function(item) item <> "XLSX")
                Dim outputFormat = export.GetType.GetProperty(format).GetValue(export), xlsx = outputFormat.GetType.GetProperty("Options").GetValue(outputFormat)
                Add("execution", output & "." & format & ".Enabled", output & "_" & format, 0, outputFormat, "Enabled", output, format)
                Dim properties = FormatProperties(format).Split(","c)
                For index = 0 To properties.Length - 1
                    ' For MHT the first listed name, AllowURLsWithJSContent, is not registered.
                    ' The index still advances, so CharacterSet maps to segment 2 and the
                    ' remaining names stay aligned.
                    If format <> "MHT" OrElse index <> 0 Then _
                        Add("execution", output & "." & format & ".Options." & properties(index), output & "_" & format, index + 1, xlsx, properties(index), output, format)
                Next
            Next

            For Each format As String In SupportedFormats(output)
                Dim exportFormat = export.GetType.GetProperty(format).GetValue(export), formatOptions = exportFormat.GetType.GetProperty("Options").GetValue(exportFormat)
                ' Nested option groups get their own records, named output_format_suffix, for
                ' example "Details_PDF_Document". AddGroup numbers these from segment 0 because
                ' such records have no Enabled slot.
                If {"XLSX", "XLS", "PDF", "DOCX"}.Contains(format) Then _
                    AddGroup(output, format, "DocumentOptions", "Document",
                             If(format = "PDF", "Application,Author,Keywords,Producer,Subject,Title",
                                If(format = "DOCX", "Author,Category,Comments,Keywords,Subject,Title", "Application,Author,Category,Comments,Company,Subject,Tags,Title")), formatOptions)
                If format = "XLSX" OrElse format = "XLS" Then AddGroup(output, format, "EncryptionOptions", "Encryption", "Password,Type", formatOptions)
                If format = "PDF" Then
                    AddGroup(output, format, "PasswordSecurityOptions", "PasswordSecurity", "EncryptionLevel,OpenPassword,PermissionsPassword", formatOptions)
                    AddGroup(output, format, "PasswordSecurityOptions.PermissionsOptions", "PasswordSecurityPermissions", "EnableScreenReaders,ChangingPermissions,EnableCopying,PrintingPermissions", formatOptions)
                End If
            Next
            ' An output still has Enabled segments for formats it cannot export, such as Image for
            ' Details, or CSV, RTF and Text for Chart. Only that Enabled flag is registered for
            ' them.
            For Each format As String In Formats.Except(SupportedFormats(output))
                Dim outputFormat = export.GetType.GetProperty(format).GetValue(export)
                Add("execution", output & "." & format & ".Enabled", output & "_" & format, 0, outputFormat, "Enabled", output, format)
                ' The key is the one Add has just created for this flag.
                Fields(("execution:" & output & "." & format & ".Enabled")).DisableOnly = True
            Next
        Next
        ' CombinedExport settings are plain properties of execution.CombinedExport, each with a
        ' whole record such as "CombinedExport_Order". They carry format XLSX, so an XLSX format
        ' filter includes them.
        For Each item In {"Enabled", "FileName", "ExportLocation", "AddDateBefore", "AddDateAfter", "DateFormat",
                          "ShowGridLines", "Details", "Summary", "Pivot", "Chart", "Order"}
            Add("execution", "CombinedExport." & item, "CombinedExport_" & item, -1, execution.CombinedExport, item, "CombinedExport", "XLSX")
        Next
        CaptureRawDataEffects()
    End Sub

    ''' <summary>
    ''' Probes a fresh native XLSXOptions object for each candidate value to see what
    ''' RawDataMode=True does to options serialized before it. Only Details fields are scanned,
    ''' because results are keyed by property name and RawDataEffectsFor applies them to every
    ''' output's XLSX options.
    ''' </summary>
    Private Sub CaptureRawDataEffects()
        ' A path of four segments keeps direct options such as
        ' "Details.XLSX.Options.AllowCellMerge" and drops Enabled and nested group fields. An
        ' Index between 1 and RawDataMode's own segment (27) keeps only options that precede
        ' RawDataMode. Read-only options are skipped.
        For Each field In Fields.Values.Where(Function(item) item.Output = "Details" AndAlso item.Format = "XLSX" AndAlso
            item.Path.Split("."c).Length = 4 AndAlso item.Index > 0 AndAlso item.Index < Fields("execution:Details.XLSX.Options.RawDataMode").Index AndAlso
            item.ReadOnlyReason Is Nothing)
            Dim values As Object()
            ' Booleans are tried as False and True. An enum is tried with all its values only when
            ' its names are exactly Default, False and True; every other type is skipped.
            If field.ValueType Is GetType(Boolean) Then values = {False, True} Else If Not field.ValueType.IsEnum OrElse
                Not [Enum].GetNames(field.ValueType).Order.SequenceEqual({"Default", "False", "True"}) Then Continue For Else _
                values = [Enum].GetValues(field.ValueType).Cast(Of Object).ToArray
            Dim propertyName = field.Path.Split("."c).Last
            For Each value In values
                ' A new options object for each value keeps one probe from affecting the next. The
                ' property is looked up by the field path's final segment.
                Dim options = New XLSXOptions, target = NativeProperty(options.GetType, propertyName)
                target.SetValue(options, value)
                ' RawDataMode is switched on only after the option is set, so the read-back shows
                ' any value that switching it on has replaced.
                options.RawDataMode = True
                Dim effective = target.GetValue(options)
                If Not Object.Equals(value, effective) Then
                    If Not rawDataEffects.ContainsKey(propertyName) Then rawDataEffects.Add(propertyName, New Dictionary(Of String, Object)(StringComparer.Ordinal))
                    ' Keys are the configured value's text, such as "True". Enum results are
                    ' stored as names while Boolean results stay Boolean, so a probe where True
                    ' reads back False is stored as "True" -> False.
                    rawDataEffects(propertyName).Add(value.ToString, If(field.ValueType.IsEnum, effective.ToString, effective))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the probe map only for direct XLSX options, those with four path segments, keyed by
    ''' the last segment. "Summary.XLSX.Options.AllowGrouping" therefore shares the entry found for
    ''' Details, and every other field, including options never overridden, gets Nothing.
    ''' </summary>
    Private Function RawDataEffectsFor(field As VdmMcpSchedulerField) As Dictionary(Of String, Object)
        Dim result As Dictionary(Of String, Object) = Nothing
        If field.Format = "XLSX" AndAlso field.Path.Split("."c).Length = 4 Then rawDataEffects.TryGetValue(field.Path.Split("."c).Last, result)
        Return result
    End Function

    ''' <summary>
    ''' Lists options whose saved value is not the value the export uses, optionally narrowed to one
    ''' output and format matched case-insensitively. Only export-format fields of the execution
    ''' scope are checked, and only when both the component and that format are enabled in records.
    ''' </summary>
    Friend Function OptionEffects(records As List(Of String), Optional output As String = Nothing, Optional format As String = Nothing) As List(Of VdmMcpSchedulerOptionEffect)
        Dim result As New List(Of VdmMcpSchedulerOptionEffect)
        For Each field In Fields.Values.Where(Function(item) item.Scope = "execution" AndAlso item.Format IsNot Nothing AndAlso
            (output Is Nothing OrElse String.Equals(item.Output, output, StringComparison.OrdinalIgnoreCase)) AndAlso
            (format Is Nothing OrElse String.Equals(item.Format, format, StringComparison.OrdinalIgnoreCase)))
            ' The format's Enabled flag is segment 0 of the "{output}_{format}" record, so only
            ' the text before the first "||" is compared with "True".
            If VdmMcpSchedulerDocument.Value(records, $"{field.Output}_Enabled") <> "True" OrElse
                VdmMcpSchedulerDocument.Value(records, $"{field.Output}_{field.Format}").Split({"||"}, StringSplitOptions.None)(0) <> "True" Then Continue For
            Dim value = field.Read(records)
            If value Is Nothing Then Continue For
            ' A field ignored by the SDK is reported only when its saved value differs from the
            ' value the SDK was seen to keep. In either case the field skips the RawDataMode
            ' check.
            If field.ReadOnlyReason IsNot Nothing Then
                If Not Object.Equals(value, field.IgnoredEffectiveValue) Then result.Add(New VdmMcpSchedulerOptionEffect With {.Path = field.Path, .ConfiguredValue = value, .EffectiveValue = field.IgnoredEffectiveValue, .Reason = field.ReadOnlyReason})
                Continue For
            End If
            ' Only direct XLSX options can carry RawDataMode overrides.
            If field.Format <> "XLSX" Then Continue For
            Dim effects = RawDataEffectsFor(field)
            ' The output's own RawDataMode must read as the Boolean True. Otherwise the override
            ' does not apply and the option is not reported.
            If effects Is Nothing OrElse Not Object.Equals(Fields($"execution:{field.Output}.XLSX.Options.RawDataMode").Read(records), True) Then Continue For
            Dim effective As Object = Nothing
            ' Conflict is false only when the configured value equals the string "Default"; any
            ' other overridden value counts as a conflict.
            If effects.TryGetValue(value.ToString, effective) Then result.Add(New VdmMcpSchedulerOptionEffect With {.Path = field.Path, .ConfiguredValue = value, .EffectiveValue = effective, .Reason = "The native XLSX SDK applies RawDataMode=true after this option and overrides its value.", .Conflict = Not Object.Equals(value, "Default")})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the same effects as OptionEffects, reshaped into anonymous objects with snake_case
    ''' member names for a JSON response.
    ''' </summary>
    Friend Function DescribeOptionEffects(records As List(Of String), output As String, format As String) As Object()
        Return OptionEffects(records, output, format).Select(Function(effect) New With {.path = effect.Path, .configured_value = effect.ConfiguredValue, .effective_value = effect.EffectiveValue, .reason = effect.Reason, .conflict = effect.Conflict}).ToArray
    End Function

    ''' <summary>
    ''' The six analysis settings share one record and are read by JSON property name, with that
    ''' record's template value as JsonDefaults. Index is -1 because no "||" split applies, and each
    ''' type comes from the native settings object.
    ''' </summary>
    Private Sub AddAnalysis(scope As String, record As String, settings As BridgeitSettings)
        Dim defaults = VdmMcpSchedulerDocument.Value(If(scope = "job", JobTemplate, ExecutionTemplate), record)
        For Each propertyName In {"WebTools", "CodeInterpreter", "Prompt", "SystemPrompt", "Timeout", "APILogging"}
            Dim field As New VdmMcpSchedulerField With {.Scope = scope, .Path = "AnalysisBridgitSettings." & propertyName, .Record = record, .Index = -1,
                .JsonProperty = propertyName, .JsonDefaults = defaults, .ValueType = NativeProperty(settings.GetType, propertyName).PropertyType}
            field.DefaultValue = field.Read(If(scope = "job", JobTemplate, ExecutionTemplate))
            Fields.Add(scope & ":" & field.Path, field)
        Next
    End Sub

    ''' <summary>
    ''' Returns a static description of the job-authoring tool set, included in every Describe
    ''' result. The workflow entry lists tool names in the order a client is expected to use them.
    ''' </summary>
    Friend Shared Function JobToolset() As Object
        Return New With {.purpose = "Set up one complete native scheduler job: job-wide configuration, saved views, per-view executions, parameters, exports, delivery and AI analysis. Authoring only; existing runner behavior is unchanged.",
                         .workflow = {"get_scheduler_instructions", "get_scheduler_capabilities", "list_scheduler_resources", "list_scheduler_email_profiles", "inspect_scheduler_view",
                                      "create_scheduler_job / open_scheduler_job", "add_scheduler_job_view", "add_scheduler_job_execution",
                                      "get_scheduler_job / update_scheduler_job", "validate_scheduler_job", "save_scheduler_job"},
                         .authorable = {"All native job-level settings: master email enable/profile/To/CC/subject/body, AIAnalysis and AnalysisBridgitSettings",
                                        "Multiple saved Advanced Query views with multiple independent named executions", "Fixed typed scalar execution parameters",
                                        "Native component/format export options and combined workbook",
                                        "Execution attachment delivery, attachment inclusion, Finished Report embedding and success/failure profiles",
                                        "Execution AIAnalysis and AnalysisBridgitSettings",
                                        "Command/PowerShell post-process text, data storage/warehouse, Insights and Finished Report printer settings (configuration only)"},
                         .scheduling = "Use get_calendar_status and the separate Calendar Browse/Manage appointment tools after saving jobs. Job authoring never implicitly grants appointment activation.",
                         .not_authorable_yet = {"New email profiles or credential editing", "Dynamic/list/conditional/relative-date execution parameters and query-builder/VoV views",
                                                "Gauge output: the native scheduler has no active Gauge exporter"},
                         .ai_runtime_note = "AI settings configure the existing VDM scheduled analysis at job-run time, using VDM's configured API key/model. MCP setup never invokes that runtime, requests a key, runs a job or calls a model."}
    End Function

    ''' <summary>
    ''' Each list must follow its format's serialized option order, since index i maps to segment
    ''' i+1 of the format record. A format with no list throws, which makes construction fail.
    ''' </summary>
    Private Shared Function FormatProperties(exportFormat As String) As String
        Select Case exportFormat
            Case "PDF" : Return "AdditionalMetadata,ConvertImagesToJpeg,ExportEditingFieldsToAcroForms,ImageQuality,NeverEmbeddedFonts,PageRange,PdfACompatibility,RasterizationResolution,ShowPrintDialogOnOpen"
            Case "CSV" : Return "QuoteStringsWithSeparators,Separator,SkipEmptyColumns,SkipEmptyRows,TextExportMode"
            Case "XLS" : Return "ExportHyperlinks,ExportMode,FitToPrintedPageHeight,FitToPrintedPageWidth,IgnoreErrors,PageRange,RasterizationResolution,RasterizeImages,RawDataMode,RightToLeftDocument,SheetName,ShowGridLines,Suppress256ColumnsWarning,Suppress65536RowsWarning,TextExportMode,WorkbookColorPaletteCompliance"
            Case "DOCX" : Return "AllowFloatingPictures,EmptyFirstPageHeaderFooter,ExportMode,ExportPageBreaks,ExportWatermarks,KeepRowHeight,PageRange,RasterizationResolution,RasterizeImages,TableLayout"
            Case "HTML" : Return "AllowURLsWithJSContent,CharacterSet,EmbedImagesInHTML,ExportMode,ExportWatermarks,InlineCss,PageBorderColor,PageBorderWidth,PageRange,RasterizationResolution,RemoveSecondarySymbols,TableLayout,Title,UseHRefHyperlinks"
            Case "MHT" : Return "AllowURLsWithJSContent,CharacterSet,ExportMode,ExportWatermarks,InlineCss,PageBorderColor,PageBorderWidth,PageRange,RasterizationResolution,RemoveSecondarySymbols,TableLayout,Title,UseHRefHyperlinks"
            Case "RTF" : Return "EmptyFirstPageHeaderFooter,ExportMode,ExportPageBreaks,ExportWatermarks,KeepRowHeight,PageRange,RasterizationResolution"
            Case "Text" : Return "Encoding,QuoteStringsWithSeparators,Separator,TextExportMode"
            Case "Image" : Return "ExportMode,Format,PageBorderColor,PageBorderWidth,PageRange,Resolution,RetainBackgroundTransparency,TextRenderingMode"
            Case Else : Throw New InvalidOperationException("Unmapped native export format.")
        End Select
    End Function

    ''' <summary>
    ''' Walks the dotted propertyPath from the format's Options object; for example,
    ''' "PasswordSecurityOptions.PermissionsOptions" reaches the nested permissions object. It then
    ''' registers each name at its own zero-based segment, for example EnableCopying at segment 2 of
    ''' "Details_PDF_PasswordSecurityPermissions".
    ''' </summary>
    Private Sub AddGroup(output As String, exportFormat As String, propertyPath As String, recordSuffix As String, names As String, native As Object)
        Dim target = native
        For Each item In propertyPath.Split("."c) : target = NativeProperty(target.GetType, item).GetValue(target) : Next
        Dim properties = names.Split(","c)
        For index = 0 To properties.Length - 1
            Add("execution", output & "." & exportFormat & ".Options." & propertyPath & "." & properties(index), output & "_" & exportFormat & "_" & recordSuffix, index, target, properties(index), output, exportFormat)
        Next
    End Sub

    ''' <summary>
    ''' Searches from the given type up through its base types, checking only each level's own
    ''' public instance properties, and returns the most-derived declaration. This avoids the
    ''' ambiguous-match error that GetProperty can raise when a derived type redeclares a property.
    ''' It returns Nothing when no level declares the name.
    ''' </summary>
    Private Shared Function NativeProperty(nativeType As Type, name As String) As PropertyInfo
        Do Until nativeType Is Nothing
            Dim declaredProperty = nativeType.GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If declaredProperty IsNot Nothing Then Return declaredProperty
            nativeType = nativeType.BaseType
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers one field. It checks that the native property exists, that the template record has
    ''' enough segments for the index, and then stores the template's value as the field's default.
    ''' Every failure throws InvalidOperationException, which makes the catalog constructor fail.
    ''' </summary>
    Private Sub Add(scope As String, path As String, [record] As String, index As Integer, target As Object, propertyName As String,
                    Optional output As String = Nothing, Optional format As String = Nothing)
        Dim targetProperty = NativeProperty(target.GetType, propertyName)
        If targetProperty Is Nothing Then Throw New InvalidOperationException("Native scheduler property is unavailable: " & path)
        Dim field As New VdmMcpSchedulerField With {.Scope = scope, .Path = path, .Record = [record], .Index = index, .ValueType = targetProperty.PropertyType, .Output = output, .Format = format}
        Dim template = If(scope = "job", JobTemplate, ExecutionTemplate), defaults = VdmMcpSchedulerDocument.Value(template, [record])
        If index >= 0 AndAlso defaults.Split({"||"}, StringSplitOptions.None).Length <= index Then Throw New InvalidOperationException("Native scheduler serialization changed: " & path)
        ' FieldCount is the template's segment count for positional fields and 0 for whole-record
        ' fields.
        field.FieldCount = If(index < 0, 0, defaults.Split({"||"}, StringSplitOptions.None).Length)
        field.DefaultValue = field.Read(template)
        ' A few options get a probe value written to a blank native object to detect settings the
        ' SDK ignores. These are XLSX PageRange "1", RasterizationResolution 144 and
        ' RasterizeImages True, plus HTML AllowURLsWithJSContent True.
        Dim xlsxDefault As Object = Nothing
        If format = "XLSX" Then
            Select Case propertyName
                Case "PageRange" : xlsxDefault = "1"
                Case "RasterizationResolution" : xlsxDefault = 144
                Case "RasterizeImages" : xlsxDefault = True
            End Select
        ElseIf format = "HTML" AndAlso propertyName = "AllowURLsWithJSContent" Then
            xlsxDefault = True
        End If
        If xlsxDefault IsNot Nothing Then
            ' A fresh instance of the target's type keeps the probe off the native object shared
            ' by the other fields. If the read-back differs, for example 144 is set but another
            ' number comes back, the field becomes read-only and that read-back value becomes the
            ' value OptionEffects compares against.
            Dim nativeDefault = Activator.CreateInstance(target.GetType)
            targetProperty.SetValue(nativeDefault, xlsxDefault)
            Dim effective = targetProperty.GetValue(nativeDefault)
            If Not Object.Equals(effective, xlsxDefault) Then
                field.ReadOnlyReason = "The installed native export SDK ignores this option. Its saved record is preserved, but MCP cannot configure it."
                field.IgnoredEffectiveValue = effective
            End If
        End If
        Fields.Add(scope & ":" & path, field)
    End Sub

    ''' <summary>
    ''' Describes the configurable controls for one scope, or for all three scopes with output and
    ''' format passed only to execution. Inputs are validated case-insensitively first, and a given
    ''' output and format pair must be one that output can export.
    ''' </summary>
    Friend Function Describe(scope As String, output As String, format As String) As Object
        If scope = "all" Then Return New With {
            .scope = "all", .object_model = JobToolset(),
            .scopes = {"job", "view", "execution"}.ToDictionary(Function(item) item,
                Function(item) Describe(item, If(item = "execution", output, Nothing), If(item = "execution", format, Nothing)))}
        If Not {"job", "view", "execution"}.Contains(scope) Then Throw New McpException("scope must be all, job, view or execution.")
        If output IsNot Nothing AndAlso Not Outputs.Concat({"CombinedExport"}).Contains(output, StringComparer.OrdinalIgnoreCase) Then Throw New McpException("Unknown output component.")
        If format IsNot Nothing AndAlso Not Formats.Contains(format, StringComparer.OrdinalIgnoreCase) Then Throw New McpException("Unknown export format. Discover the available formats for the selected output.")
        If format IsNot Nothing AndAlso output IsNot Nothing AndAlso Not SupportedFormats(output).Contains(format, StringComparer.OrdinalIgnoreCase) Then Throw New McpException("The native scheduler does not export this format for the selected output.")
        ' Without an output, only fields not tied to a component are listed; with an output, only
        ' that component's fields. For example, execution/Details/PDF returns Details.FileName and
        ' the Details.PDF fields but not JobName or Details.XLSX fields. Timeout is bounded from 1
        ' to 1440, and Prompt and SystemPrompt are flagged multiline.
        Return New With {.scope = scope, .object_model = JobToolset(), .outputs = Outputs.Concat({"CombinedExport"}).ToArray,
                         .formats_by_output = Outputs.Concat({"CombinedExport"}).ToDictionary(Function(item) item, Function(item) SupportedFormats(item)),
                         .controls = Fields.Values.Where(Function(item) item.Scope = scope AndAlso
                                                              (output Is Nothing AndAlso item.Output Is Nothing OrElse
                                                               String.Equals(item.Output, output, StringComparison.OrdinalIgnoreCase)) AndAlso
                                                              (format Is Nothing OrElse item.Format Is Nothing OrElse
                                                               String.Equals(item.Format, format, StringComparison.OrdinalIgnoreCase))).Select(
                             Function([field]) New With {
                                 [field].Path, .type = [field].TypeName, .allowed_values = [field].Choices, .[default] = [field].DefaultValue,
                                 .secret = [field].IsSecret, .disable_only = [field].DisableOnly, .read_only = [field].ReadOnlyReason IsNot Nothing,
                                 .unavailable_reason = [field].ReadOnlyReason, .effective_value_when_read = [field].IgnoredEffectiveValue,
                                 .effects_when_raw_data_mode = RawDataEffectsFor([field]), .allows_combination = [field].ValueType.IsEnum AndAlso
                                     [field].ValueType.IsDefined(GetType(FlagsAttribute), False), .multiline = [field].JsonProperty = "Prompt" OrElse
                                     [field].JsonProperty = "SystemPrompt" OrElse [field].IsMultiline,
                                 .minimum = If([field].JsonProperty = "Timeout", CType(1, Integer?), Nothing),
                                 .maximum = If([field].JsonProperty = "Timeout", CType(1440, Integer?), Nothing)}).ToArray,
                         .standard_behavior = {"Set a component Enabled and its format Enabled to export it; FileName and ExportLocation are required for every enabled output.",
                                                "XLSX ExportMode SingleFilePageByPage means one workbook with native report pages as worksheets; DifferentFiles creates separate files. Data-aware grid export does not support page splitting: choose UsePreviewExport=true and ExportType=WYSIWYG for page-based export.",
                                                "Read-only export fields are ignored by the installed SDK; saved records are preserved but writes are rejected. effects_when_raw_data_mode maps configured values to their native effective values when XLSX RawDataMode=true. Explicit conflicts block saving; Default resolutions are reported as warnings. get_scheduler_job returns export_option_effects for enabled exports.",
                                                "CombinedExport creates one XLSX workbook from selected Details/Summary/Pivot/Chart of ONE execution. Supply the desired ordered component names; the adapter appends omitted, unselected native components because VDM's loader requires all four in the stored order. Selection flags control inclusion. It does not combine different views/executions or Finished Reports.",
                                                "CombinedExport uses fixed native SingleFilePageByPage/WYSIWYG export; standalone XLSX settings do not configure that workbook.",
                                                "Formats vary by output: grids/Finished Reports support XLSX, XLS, PDF, CSV, DOCX, HTML, MHT, RTF and Text; Chart supports XLSX, XLS, PDF, DOCX, HTML, MHT and Image. Historical inactive format records remain preserved; disable_only Enabled fields accept false so an existing inactive export can be disabled. Enabled formats with no native exporter block saving.",
                                                "Enum fields with allows_combination=true accept comma-separated listed names for native flag combinations.",
                                                "Export passwords are write-only: supply a password to replace it, or an empty string to clear it. Existing passwords are never decrypted or returned. Native encryption is machine-bound; configure and run protected jobs on the same machine.",
                                                "Image Format uses installed image format names, Text Encoding uses encoding web names, and PageBorderColor accepts named colors or hexadecimal ARGB. MHT's deprecated AllowURLsWithJSContent field is preserved but not editable because the native reader ignores it.",
                                                "SuccessEmailProfile and FailureEmailProfile use the selected profile's default recipients. EmailTo/EmailCC override attachment/job-delivery recipients, not success/failure-alert recipients.",
                                                "Master email requires explicit job EmailTo or EmailCC (the native master sender does not use the profile's default recipients) and at least one enabled execution with IncludeInJobEmail. Execution attachment delivery can fall back to profile recipients.",
                                                "Job AIAnalysis applies to the master email and requires SendMasterEmail; execution AIAnalysis applies to that execution's EmailAttachments. AnalysisBridgitSettings has separate job/execution scope. CodeInterpreter is required to analyze workbook/Office/image exports through the existing native analysis runtime; prompts, timeout, web tools and logging configure that runtime without invoking it.",
                                                "Command/PowerShell, storage/warehouse, Insights and printer fields author existing native configuration only. MCP does not run commands, upload data, write warehouse tables, render Insights or print. Runner permissions, target connectivity and printer/label existence remain unverified.",
                                                "DateValue supports native runtime date tokens, but parameter date rules are not authored in this first milestone. Never freeze a relative-date request to today's date.",
                                                "Discovery describes configured values, not proof of runner folder permissions, SMTP/Graph delivery, export success or execution readiness on another machine."}}
    End Function

    ''' <summary>
    ''' Writes changes into the caller's records in place, resolving each key case-insensitively as
    ''' scope:key. Nothing is a no-op, and more than 100 changes are refused before anything is
    ''' written. Changes are applied in dictionary order, so an unknown key or a failing Write stops
    ''' the loop with earlier changes already applied.
    ''' </summary>
    Friend Sub Apply(scope As String, records As List(Of String), changes As Dictionary(Of String, JsonElement))
        If changes Is Nothing Then Return
        If changes.Count > 100 Then Throw New McpException("Update at most 100 settings per call.")
        For Each change In changes
            Dim field As VdmMcpSchedulerField = Nothing
            If Not Fields.TryGetValue(scope & ":" & change.Key, field) Then _
                Throw New McpException("Unsupported setting. Discover exact paths with get_scheduler_capabilities: " & change.Key)
            field.Write(records, change.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns the scope's component-independent fields always. A component's fields are returned
    ''' only when output names that component, further narrowed by format, and fields without a
    ''' format are always kept. Paths are unique within a scope, so the ordinal dictionary never
    ''' receives duplicate keys.
    ''' </summary>
    Friend Function ReadSettings(scope As String, records As List(Of String), Optional output As String = Nothing, Optional format As String = Nothing) As Dictionary(Of String, Object)
        Return Fields.Values.Where(Function([field]) [field].Scope = scope AndAlso
                                       ([field].Output Is Nothing OrElse output IsNot Nothing AndAlso
                                        String.Equals([field].Output, output, StringComparison.OrdinalIgnoreCase) AndAlso
                                        (format Is Nothing OrElse [field].Format Is Nothing OrElse
                                         String.Equals([field].Format, format, StringComparison.OrdinalIgnoreCase)))).ToDictionary(
            Function([field]) [field].Path, Function([field]) [field].Read(records), StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Covers each component, including CombinedExport, that is enabled or has a non-empty FileName
    ''' record. For each one, only whole-record fields and Enabled flags are read, such as
    ''' Details.FileName and Details.PDF.Enabled; positional options such as
    ''' Details.XLSX.Options.SheetName are left out.
    ''' </summary>
    Friend Function ExportSummary(records As List(Of String)) As Object()
        Return Outputs.Concat({"CombinedExport"}).Where(Function(output) VdmMcpSchedulerDocument.Value(records, $"{output}_Enabled") = "True" OrElse
            VdmMcpSchedulerDocument.Value(records, $"{output}_FileName") <> "").Select(
            Function(output) New With {.output = output, .settings = Fields.Values.Where(Function([field]) String.Equals([field].Output, output, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                          ([field].Index < 0 OrElse [field].Path.EndsWith(".Enabled", StringComparison.Ordinal))).ToDictionary(
                Function([field]) [field].Path, Function([field]) [field].Read(records), StringComparer.Ordinal)}).ToArray
    End Function
End Class
