' Turns saved view files, made of '!!'-delimited records plus marker-bounded XML and RTF sections,
' and in-memory ViewInfo objects into SQL text and knowledge data. ParseView or CreateParsedView
' fills a private ParsedVdmView, and BuildGeneratedQuery assembles SELECT, FROM and joins, WHERE
' and ORDER BY from it, then rewrites table-qualified names to aliases. The file-based entry
' points also strip image, text box and serialized resource nodes from the report layouts and
' gather calculated-field expressions, returning either indented JSON or a
' VdmKnowledgeImportResult. Option Compare Text makes = and Select Case on strings
' case-insensitive throughout.
Option Compare Text

Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Every member is Shared and each public call builds its own ParsedVdmView, so no parse state
''' carries over from one call to the next.
''' </summary>
Public NotInheritable Class VdmKnowledgeViewHelper

    ''' <summary>
    ''' Passed as the event id argument of GlobalVars.WriteLog for each generated-query log entry;
    ''' changing it changes how those entries are identified in the log.
    ''' </summary>
    Private Const BuildGeneratedQueryLogId As Integer = 18462

    ''' <summary>
    ''' The private constructor blocks instantiation, so callers can only use the Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' JSON payload written by BuildKnowledgeDocumentJsonAsync. Json.NET uses the property names as
    ''' the JSON keys, so these lower-case names are the document's field names and renaming one
    ''' changes the output. Each property starts as an empty string.
    ''' </summary>
    Private NotInheritable Class VdmKnowledgeDocument

        Public Property viewName As String = ""
        Public Property generatedQuery As String = ""
        Public Property advancedQuery As String = ""
        Public Property notes As String = ""
        Public Property finishedReportLayout As String = ""
        Public Property visualizeLayout As String = ""

    End Class

    ''' <summary>
    ''' Reads the whole file once and fills every JSON field from the same line list. The generated
    ''' query is built and logged unconditionally, even when the view uses an advanced query, while
    ''' the advanced text is filled only when UseAdvancedQuery is true, so a consumer can see both.
    ''' Both layout sections pass through FilterImportedLayoutXml before being stored.
    ''' </summary>
    Public Shared Async Function BuildKnowledgeDocumentJsonAsync(fileName As String, connectionName As String) As Task(Of String)
        Dim lines As List(Of String) = (Await Net48.ReadAllLinesAsync(fileName).ConfigureAwait(False)).ToList()
        ' The file name without its extension becomes the view name; ParseView never overwrites
        ' it.
        Dim parsedView As ParsedVdmView = ParseView(lines, Path.GetFileNameWithoutExtension(fileName))
        Dim document As New VdmKnowledgeDocument With {
            .viewName = parsedView.ViewName,
            .generatedQuery = BuildGeneratedKnowledgeQuery(parsedView, connectionName),
            .advancedQuery = If(parsedView.UseAdvancedQuery, NormalizeVdmInlineText(parsedView.AdvancedDetails), ""),
            .notes = ExtractReadableNotes(lines),
            .finishedReportLayout = FilterImportedLayoutXml(ExtractVdmSection(lines, "StartFinishedReport", "EndFinishedReport"), True),
            .visualizeLayout = FilterImportedLayoutXml(ExtractFirstAvailableSection(lines,
                                                        Tuple.Create("StartVisualizeData", "EndVisualizeData"),
                                                        Tuple.Create("StartVisualize", "EndVisualize")), True)
        }

        Return JsonConvert.SerializeObject(document, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Thin wrapper that returns only the SQL template of the import result, so the layout and
    ''' expression extraction still runs and its results are discarded.
    ''' </summary>
    Public Shared Async Function BuildSystemCardQueryInputAsync(fileName As String, connectionName As String) As Task(Of String)
        Dim importResult As VdmKnowledgeImportResult = Await ExtractExampleReportImportAsync(fileName, connectionName).ConfigureAwait(False)
        Return importResult.SqlTemplate
    End Function

    ''' <summary>
    ''' Builds the import record for one file. The SQL template is the advanced query when the view
    ''' uses one, otherwise the generated query, which is also logged. Parameters and variable
    ''' filters go through ConnectionKnowledgeStore's clone helpers rather than being handed over as
    ''' the parsed lists themselves.
    ''' </summary>
    Public Shared Async Function ExtractExampleReportImportAsync(fileName As String, connectionName As String) As Task(Of VdmKnowledgeImportResult)
        Dim lines As List(Of String) = (Await Net48.ReadAllLinesAsync(fileName).ConfigureAwait(False)).ToList()
        Dim parsedView As ParsedVdmView = ParseView(lines, Path.GetFileNameWithoutExtension(fileName))
        Dim sqlTemplate As String =
            If(parsedView.UseAdvancedQuery,
               NormalizeVdmInlineText(parsedView.AdvancedDetails),
               BuildGeneratedKnowledgeQuery(parsedView, connectionName))

        Return New VdmKnowledgeImportResult With {
            .ViewName = parsedView.ViewName,
            .SourceFilePath = If(fileName, "").Trim(),
            .SqlTemplate = NormalizeQueryForSystemCard(sqlTemplate),
            .FinishedReportXml = FilterImportedLayoutXml(ExtractVdmSection(lines, "StartFinishedReport", "EndFinishedReport"), True),
            .VisualizeXml = FilterImportedLayoutXml(ExtractFirstAvailableSection(lines,
                                                        Tuple.Create("StartVisualizeData", "EndVisualizeData"),
                                                        Tuple.Create("StartVisualize", "EndVisualize")), True),
            .EmbeddedExpressions = BuildImportedExpressions(
                ParseEmbeddedExpressions(lines),
                FilterImportedLayoutXml(ExtractVdmSection(lines, "StartFinishedReport", "EndFinishedReport"), True),
                FilterImportedLayoutXml(ExtractFirstAvailableSection(lines,
                                                        Tuple.Create("StartVisualizeData", "EndVisualizeData"),
                                                        Tuple.Create("StartVisualize", "EndVisualize")), True)),
            .Parameters = ConnectionKnowledgeStore.CloneKnowledgeParameters(parsedView.Parameters),
            .VariableFilters = ConnectionKnowledgeStore.CloneKnowledgeVariableFilters(parsedView.VariableFilters)
        }
    End Function

    ''' <summary>
    ''' Builds query text for a view already loaded in memory. Unlike the file-based paths this
    ''' calls BuildGeneratedQuery directly, so nothing is logged, and an advanced query is returned
    ''' with its line breaks kept rather than collapsed. A null view gives an empty string.
    ''' </summary>
    Public Shared Function BuildCurrentViewQueryText(view As ViewInfo, connectionName As String) As String
        If view Is Nothing Then
            Return ""
        End If

        If view.UseAdvancedQuery Then
            Return NormalizeVdmInlineText(view.AdvancedDetails)
        End If

        Return BuildGeneratedQuery(CreateParsedView(view), connectionName)
    End Function

    ''' <summary>
    ''' Single pass over the file in line order. Only lines starting with '!!' are records;
    ''' splitting on '!!' leaves an empty first element, so parts(1) is the record kind and fields
    ''' start at parts(2), e.g. '!!ReportTable!!Orders!!o!!dbo' gives kind 'ReportTable', name
    ''' 'Orders', alias 'o', prefix 'dbo'. Order matters because TableLink and ParameterValue
    ''' records look up records read earlier. The XML sections are read after the loop.
    ''' </summary>
    Private Shared Function ParseView(lines As IList(Of String), viewName As String) As ParsedVdmView
        Dim parsedView As New ParsedVdmView With {.ViewName = viewName}

        For Each line As String In lines
            If String.IsNullOrWhiteSpace(line) OrElse Not line.StartsWith("!!", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim parts() As String = SplitVdmLine(line)
            ' A line with no kind field after the leading '!!' is ignored.
            If parts.Length < 2 Then
                Continue For
            End If

            Select Case parts(1)
                ' ReportField receives the full raw line and reads it itself, not the split parts.
                Case "ReportField"
                    Dim tableField As New ReportField
                    tableField.Read(line)
                    parsedView.ReportFields.Add(tableField)

                Case "MDSLinkedField"
                    Dim mdsField As New ReportField
                    mdsField.Read(line)
                    parsedView.MdsLinkedFields.Add(mdsField)

                Case "ReportTable"
                    Dim table As New VDMTable With {
                        .TableName = GetVdmPart(parts, 2),
                        .TableAlias = GetVdmPart(parts, 3),
                        .TablePrefix = GetVdmPart(parts, 4)
                    }

                    ' Missing or non-numeric geometry ends up as 0, because Integer.TryParse
                    ' writes 0 on failure.
                    Dim top As Integer
                    Dim left As Integer
                    Dim height As Integer
                    Dim width As Integer
                    Integer.TryParse(GetVdmPart(parts, 5), top)
                    Integer.TryParse(GetVdmPart(parts, 6), left)
                    Integer.TryParse(GetVdmPart(parts, 7), height)
                    Integer.TryParse(GetVdmPart(parts, 8), width)

                    table.Top = top
                    table.Left = left
                    table.Height = height
                    table.Width = width

                    ' The field count picks the layout. 13 or more fields carry a connection at
                    ' index 9 followed by the command-table flag, command text and field-name
                    ' flag; exactly 12 carry those three command fields from index 9 with no
                    ' connection; 10 or 11 carry only the connection. With fewer than 10 none of
                    ' the four is set here.
                    If parts.Length >= 13 Then
                        table.Connection = GetVdmPart(parts, 9)
                        table.CommandTable = ParseBooleanVdmValue(GetVdmPart(parts, 10))
                        table.CommandText = NormalizeVdmInlineText(GetVdmPart(parts, 11))
                        table.ReplaceFieldNames = ParseBooleanVdmValue(GetVdmPart(parts, 12))
                    ElseIf parts.Length >= 12 Then
                        table.CommandTable = ParseBooleanVdmValue(GetVdmPart(parts, 9))
                        table.CommandText = NormalizeVdmInlineText(GetVdmPart(parts, 10))
                        table.ReplaceFieldNames = ParseBooleanVdmValue(GetVdmPart(parts, 11))
                    ElseIf parts.Length >= 10 Then
                        table.Connection = GetVdmPart(parts, 9)
                    End If

                    parsedView.ReportTables.Add(table)

                ' The operand falls back to AND when blank; BuildFromClause uses it when several
                ' conditions are chained into one ON clause.
                Case "TableLink"
                    Dim link As New VDMTableLink With {
                        .SourceTable = GetVdmPart(parts, 2),
                        .SourceField = GetVdmPart(parts, 3),
                        .DestinationTable = GetVdmPart(parts, 4),
                        .DestinationField = GetVdmPart(parts, 5),
                        .Type = GetVdmPart(parts, 6),
                        .Operand = If(String.IsNullOrWhiteSpace(GetVdmPart(parts, 7)), "AND", GetVdmPart(parts, 7))
                    }

                    ' The link is kept only if its source table, matched by name or alias, came
                    ' from a ReportTable line earlier in the file; otherwise it is dropped without
                    ' error. A matched table is added to SourceTables unless already listed and
                    ' collects its links in file order, which is the order BuildFromClause walks
                    ' them.
                    Dim sourceTable As VDMTable = ReturnTableByAlias(parsedView, link.SourceTable)
                    If sourceTable IsNot Nothing Then
                        If Not parsedView.SourceTables.Contains(sourceTable) Then
                            parsedView.SourceTables.Add(sourceTable)
                        End If

                        sourceTable.Links.Add(link)
                    End If

                Case "UseAdvancedQuery"
                    parsedView.UseAdvancedQuery = ParseBooleanVdmValue(GetVdmPart(parts, 2))

                Case "AdvancedDetails"
                    parsedView.AdvancedDetails = GetVdmPart(parts, 2)

                Case "SelectDistinct"
                    parsedView.SelectDistinct = ParseBooleanVdmValue(GetVdmPart(parts, 2))

                Case "UseTableAlias"
                    parsedView.UseAliasInQuery = ParseBooleanVdmValue(GetVdmPart(parts, 2))

                Case "AutoDetectACEDataTypes"
                    parsedView.AutoDetectAceDataTypes = ParseBooleanVdmValue(GetVdmPart(parts, 2))

                Case "AdvancedFilteringOption"
                    parsedView.AdvancedFilteringOption = ParseBooleanVdmValue(GetVdmPart(parts, 2))

                Case "AdvancedFiltering"
                    parsedView.AdvancedFiltering = GetVdmPart(parts, 2)

                Case "Parameter"
                    ' A Parameter line without a name field yields Nothing and is skipped.
                    Dim importedParameter As ViewParameter = ParseImportedParameter(parts)
                    If importedParameter IsNot Nothing Then
                        parsedView.Parameters.Add(importedParameter)
                    End If

                Case "ParameterValue"
                    ' Sets the value on a Parameter already parsed, so a ParameterValue line that
                    ' comes before its Parameter line, or names an unknown parameter, has no
                    ' effect.
                    ApplyImportedParameterValue(parsedView.Parameters, GetVdmPart(parts, 2), NormalizeParameterText(GetVdmPart(parts, 3)))

                Case "VariableFilter"
                    ' The statement keeps its line breaks, with '<br/>' turned into CRLF.
                    parsedView.VariableFilters.Add(New VDMVariableFilter With {
                        .Name = GetVdmPart(parts, 2),
                        .Statement = NormalizeParameterText(GetVdmPart(parts, 3))
                    })

            End Select
        Next

        ' The sections are read after the record loop so that table aliases from ReportTable lines
        ' are already known when TableInfo data types are registered under alias-qualified names.
        parsedView.FilterInfoXml = ExtractVdmSection(lines, "StartFilterInfo", "EndFilterInfo")
        parsedView.SortingInfoXml = ExtractVdmSection(lines, "StartSortingInfo", "EndSortingInfo")
        AddImportedFieldDataTypes(parsedView, ExtractVdmSection(lines, "StartTableInfo", "EndTableInfo"))

        Return parsedView
    End Function

    ''' <summary>
    ''' Copies a ViewInfo into the same ParsedVdmView shape ParseView produces, so
    ''' BuildGeneratedQuery behaves the same for files and for views in memory. Null strings become
    ''' empty, null collections are skipped, and the filter and sorting streams are decoded to text.
    ''' Field data types come from each report table's Fields instead of a TableInfo section.
    ''' </summary>
    Private Shared Function CreateParsedView(view As ViewInfo) As ParsedVdmView
        Dim parsedView As New ParsedVdmView With {
            .ViewName = If(view.ViewName, ""),
            .UseAdvancedQuery = view.UseAdvancedQuery,
            .AdvancedDetails = If(view.AdvancedDetails, ""),
            .SelectDistinct = view.SelectDistinct,
            .UseAliasInQuery = view.UseAliasInQuery,
            .AutoDetectAceDataTypes = view.AutoDetectAceDataTypes,
            .AdvancedFilteringOption = view.AdvancedFilteringOption,
            .AdvancedFiltering = If(view.AdvancedFiltering, ""),
            .FilterInfoXml = ReadStreamText(view.FilterInfo),
            .SortingInfoXml = ReadStreamText(view.SortingInfo)
        }

        If view.ReportFields IsNot Nothing Then
            parsedView.ReportFields.AddRange(view.ReportFields)
        End If

        If view.ReportTables IsNot Nothing Then
            parsedView.ReportTables.AddRange(view.ReportTables)
        End If

        ' SourceTables is taken from the view as stored; unlike ParseView it is not rebuilt from
        ' the link records.
        If view.VDMSourceTables IsNot Nothing Then
            parsedView.SourceTables.AddRange(view.VDMSourceTables)
        End If

        If view.Parameters IsNot Nothing Then
            parsedView.Parameters.AddRange(view.Parameters)
        End If

        If view.VariableFilters IsNot Nothing Then
            parsedView.VariableFilters.AddRange(view.VariableFilters)
        End If

        AddCurrentViewFieldDataTypes(parsedView)

        Return parsedView
    End Function

    ''' <summary>
    ''' Maps a Parameter record's positional fields onto a ViewParameter. Fields 2 to 6 are always
    ''' read, with missing ones becoming empty or False; fields 7 to 35 are set only when the line
    ''' has that many fields, so shorter lines keep whatever ViewParameter starts with. Fields 5, 7,
    ''' 28 and 32 to 34 have '&lt;br/&gt;' turned back into line breaks.
    ''' </summary>
    Private Shared Function ParseImportedParameter(parts() As String) As ViewParameter
        ' parts.Length of 2 or less means the line has no name field, since parts(0) is empty and
        ' parts(1) is the kind.
        If parts Is Nothing OrElse parts.Length <= 2 Then
            Return Nothing
        End If

        Dim parameter As New ViewParameter With {
            .Name = GetVdmPart(parts, 2),
            .Type = GetVdmPart(parts, 3),
            .Dynamic = ParseBooleanVdmValue(GetVdmPart(parts, 4)),
            .DefaultValue = NormalizeParameterText(GetVdmPart(parts, 5))
        }

        ' The value list holds comma-separated entries of 'value||description', e.g.
        ' '1||Open,2||Closed,3' gives (1, Open), (2, Closed) and (3, ''). Blank entries are
        ' skipped, and an entry with more than one '||' keeps only its first two pieces.
        Dim valueList As String = GetVdmPart(parts, 6)
        If Not String.IsNullOrWhiteSpace(valueList) Then
            Dim parameterEntries() As String = valueList.Split(","c)
            For Each entry In parameterEntries
                If String.IsNullOrWhiteSpace(entry) Then
                    Continue For
                End If

                Dim pv() As String = entry.Split(New String() {"||"}, StringSplitOptions.None)
                If pv.Length > 1 Then
                    parameter.ValueList.Add(New ParameterValue With {
                        .Value = pv(0),
                        .Description = pv(1)
                    })
                Else
                    parameter.ValueList.Add(New ParameterValue With {
                        .Value = entry,
                        .Description = ""
                    })
                End If
            Next
        End If

        ' HasVdmPart counts a field as present even when its text is empty, so an empty trailing
        ' field still replaces the starting value with an empty string, False or 0.
        If HasVdmPart(parts, 7) Then
            parameter.DynamicQuery = NormalizeParameterText(GetVdmPart(parts, 7))
        End If

        If HasVdmPart(parts, 8) Then
            parameter.DataType = GetVdmPart(parts, 8)
        End If

        If HasVdmPart(parts, 9) Then
            parameter.ObjectIdentifier = GetVdmPart(parts, 9)
        End If

        If HasVdmPart(parts, 10) Then
            parameter.Description = GetVdmPart(parts, 10)
        End If

        If HasVdmPart(parts, 11) Then
            parameter.PromptPage = ParseIntegerVdmValue(GetVdmPart(parts, 11))
        End If

        If HasVdmPart(parts, 12) Then
            parameter.Order = ParseIntegerVdmValue(GetVdmPart(parts, 12))
        End If

        If HasVdmPart(parts, 13) Then
            parameter.Enabled = ParseBooleanVdmValue(GetVdmPart(parts, 13))
        End If

        If HasVdmPart(parts, 14) Then
            parameter.VariableFilter = ParseBooleanVdmValue(GetVdmPart(parts, 14))
        End If

        If HasVdmPart(parts, 15) Then
            parameter.AllowSuppressSQL = ParseBooleanVdmValue(GetVdmPart(parts, 15))
        End If

        If HasVdmPart(parts, 16) Then
            parameter.SQLStatement = GetVdmPart(parts, 16)
        End If

        If HasVdmPart(parts, 17) Then
            parameter.SuppressValue = GetVdmPart(parts, 17)
        End If

        If HasVdmPart(parts, 18) Then
            parameter.Required = ParseBooleanVdmValue(GetVdmPart(parts, 18))
        End If

        If HasVdmPart(parts, 19) Then
            parameter.EnabledByParameter = GetVdmPart(parts, 19)
        End If

        If HasVdmPart(parts, 20) Then
            parameter.ParameterValue = GetVdmPart(parts, 20)
        End If

        If HasVdmPart(parts, 21) Then
            parameter.DialogType = GetVdmPart(parts, 21)
        End If

        If HasVdmPart(parts, 22) Then
            parameter.DateTimePickerType = GetVdmPart(parts, 22)
        End If

        If HasVdmPart(parts, 23) Then
            parameter.DateFormat = GetVdmPart(parts, 23)
        End If

        If HasVdmPart(parts, 24) Then
            parameter.TimeFormat = GetVdmPart(parts, 24)
        End If

        If HasVdmPart(parts, 25) Then
            parameter.DefaultQueryValue = GetVdmPart(parts, 25)
        End If

        If HasVdmPart(parts, 26) Then
            parameter.ResetOnSearch = ParseBooleanVdmValue(GetVdmPart(parts, 26))
        End If

        If HasVdmPart(parts, 27) Then
            parameter.DynamicDefaultValue = ParseBooleanVdmValue(GetVdmPart(parts, 27))
        End If

        If HasVdmPart(parts, 28) Then
            parameter.EnabledByExpression = NormalizeParameterText(GetVdmPart(parts, 28))
        End If

        If HasVdmPart(parts, 29) Then
            parameter.RestrictList = ParseBooleanVdmValue(GetVdmPart(parts, 29))
        End If

        If HasVdmPart(parts, 30) Then
            parameter.QueryOverride_Enabled = ParseBooleanVdmValue(GetVdmPart(parts, 30))
        End If

        If HasVdmPart(parts, 31) Then
            parameter.QueryOverride_Dynamic = ParseBooleanVdmValue(GetVdmPart(parts, 31))
        End If

        If HasVdmPart(parts, 32) Then
            parameter.QueryOverride_Value = NormalizeParameterText(GetVdmPart(parts, 32))
        End If

        If HasVdmPart(parts, 33) Then
            parameter.QueryOverride_ParameterOverride = NormalizeParameterText(GetVdmPart(parts, 33))
        End If

        If HasVdmPart(parts, 34) Then
            parameter.QueryOverride_ParameterOverrideValue = NormalizeParameterText(GetVdmPart(parts, 34))
        End If

        If HasVdmPart(parts, 35) Then
            parameter.UseQueryDefaultValueForScheduling = ParseBooleanVdmValue(GetVdmPart(parts, 35))
        End If

        Return parameter
    End Function

    Private Shared Function HasVdmPart(parts() As String, index As Integer) As Boolean
        Return parts IsNot Nothing AndAlso index >= 0 AndAlso parts.Length > index
    End Function

    ''' <summary>
    ''' Matches by name with surrounding whitespace and question marks ignored on both sides and
    ''' case ignored, so a value line naming 'Region' reaches a parameter named '?Region?'. Only the
    ''' first match is updated; a null list, blank name or no match changes nothing.
    ''' </summary>
    Private Shared Sub ApplyImportedParameterValue(parameters As IList(Of ViewParameter), parameterName As String, parameterValue As String)
        If parameters Is Nothing OrElse String.IsNullOrWhiteSpace(parameterName) Then
            Return
        End If

        Dim targetName As String = NormalizeImportedParameterName(parameterName)
        Dim parameter As ViewParameter = parameters.FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                                                   String.Equals(NormalizeImportedParameterName(item.Name), targetName,
                                                                                 StringComparison.OrdinalIgnoreCase))
        If parameter IsNot Nothing Then
            parameter.Value = parameterValue
        End If
    End Sub

    ''' <summary>
    ''' Trim runs before the question marks are removed so outer whitespace cannot shield them, e.g.
    ''' ' ?Region? ' becomes 'Region'.
    ''' </summary>
    Private Shared Function NormalizeImportedParameterName(value As String) As String
        Return If(value, "").Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' Returns the whole stream as text. Any read failure gives an empty string, which downstream
    ''' means no filter or no sorting for the view.
    ''' </summary>
    Private Shared Function ReadStreamText(stream As MemoryStream) As String
        If stream Is Nothing OrElse stream.Length = 0 Then
            Return ""
        End If

        ' The position is saved here and restored in Finally, so the caller's stream is left where
        ' it was even after a failed read.
        Dim originalPosition As Long = stream.Position

        Try
            stream.Position = 0

            ' The final True keeps the stream open when the reader is disposed; UTF-8 is assumed
            ' unless a byte order mark says otherwise.
            Using reader As New StreamReader(stream, Encoding.UTF8, True, 1024, True)
                Return reader.ReadToEnd()
            End Using
        Catch
            Return ""
        Finally
            Try
                ' Restoring can throw on a stream that can no longer seek; that error is ignored
                ' so it cannot replace the text already being returned.
                stream.Position = originalPosition
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reads the TableInfo XML, where each root child other than 'schema' is a row whose element
    ''' name is a table name and whose Field and Datatype children give a column name and an integer
    ''' type index. Each row is registered under the bare field name, under 'Table.Field', and under
    ''' 'Alias.Field' for every report table with that name. Unparseable XML, or rows lacking a
    ''' name, field or integer type, are skipped without error.
    ''' </summary>
    Private Shared Sub AddImportedFieldDataTypes(parsedView As ParsedVdmView, tableInfoXml As String)
        If parsedView Is Nothing OrElse String.IsNullOrWhiteSpace(tableInfoXml) Then
            Return
        End If

        Dim tableInfoDoc As XDocument
        Try
            tableInfoDoc = XDocument.Parse(tableInfoXml)
        Catch
            Return
        End Try

        For Each table As XElement In tableInfoDoc.Root.
                Elements().
                Where(Function(element) Not String.Equals(element.Name.LocalName, "schema", StringComparison.OrdinalIgnoreCase))

            Dim tableName As String = table.Name.LocalName
            Dim fieldName As String = GetChildElementValue(table, "Field")
            Dim dataTypeText As String = GetChildElementValue(table, "Datatype")
            Dim dataTypeIndex As Integer

            If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(fieldName) OrElse
               Not Integer.TryParse(dataTypeText, dataTypeIndex) Then
                Continue For
            End If

            AddFieldDataType(parsedView, tableName, fieldName, dataTypeIndex)

            ' Alias keys let filter cells written as 'o.Status' resolve although TableInfo names
            ' the table, e.g. table Orders with alias o registers both 'Orders.Status' and
            ' 'o.Status'.
            For Each reportTable In parsedView.ReportTables.Where(Function(item) String.Equals(item.TableName, tableName, StringComparison.OrdinalIgnoreCase))
                AddFieldDataType(parsedView, reportTable.TableAlias, fieldName, dataTypeIndex)
            Next
        Next
    End Sub

    ''' <summary>
    ''' In-memory counterpart of AddImportedFieldDataTypes: each report table's Fields supply the
    ''' type index, registered under the table name and under the alias. Only indexes whose
    ''' invariant text parses as an integer are used; the others are skipped.
    ''' </summary>
    Private Shared Sub AddCurrentViewFieldDataTypes(parsedView As ParsedVdmView)
        If parsedView Is Nothing Then
            Return
        End If

        For Each table In parsedView.ReportTables.Where(Function(item) item IsNot Nothing AndAlso item.Fields IsNot Nothing)
            For Each field In table.Fields.Where(Function(item) item IsNot Nothing)
                Dim dataTypeIndex As Integer
                If Integer.TryParse(Convert.ToString(field.DataTypeIndex, CultureInfo.InvariantCulture), dataTypeIndex) Then
                    AddFieldDataType(parsedView, table.TableName, field.FieldName, dataTypeIndex)
                    AddFieldDataType(parsedView, table.TableAlias, field.FieldName, dataTypeIndex)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Bare names keep the first type seen while qualified names keep the last. Example: Orders.Id
    ''' with type 3 then Customers.Id with type 8 gives 'Id' = 3, 'Orders.Id' = 3 and 'Customers.Id'
    ''' = 8, so an unqualified filter on Id uses 3. Key case is ignored through the dictionary's
    ''' comparer.
    ''' </summary>
    Private Shared Sub AddFieldDataType(parsedView As ParsedVdmView, tableName As String, fieldName As String, dataTypeIndex As Integer)
        If parsedView Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then
            Return
        End If

        Dim cleanField As String = fieldName.Trim()
        If Not parsedView.FieldDataTypes.ContainsKey(cleanField) Then
            parsedView.FieldDataTypes(cleanField) = dataTypeIndex
        End If

        If Not String.IsNullOrWhiteSpace(tableName) Then
            Dim qualifiedName As String = $"{tableName.Trim()}.{cleanField}"
            parsedView.FieldDataTypes(qualifiedName) = dataTypeIndex
        End If
    End Sub

    ''' <summary>
    ''' Local names are compared with =, which Option Compare Text makes case-insensitive; the first
    ''' matching child wins and a missing child gives an empty string.
    ''' </summary>
    Private Shared Function GetChildElementValue(element As XElement, localName As String) As String
        If element Is Nothing Then
            Return ""
        End If

        Dim child As XElement = element.Elements().FirstOrDefault(Function(item) item.Name.LocalName = localName)

        Return If(child Is Nothing, "", child.Value)
    End Function

    ''' <summary>
    ''' Assembles the statement in a fixed order: SELECT list, FROM clause (which also collects
    ''' implicit link conditions), WHERE, ORDER BY, then alias rewriting over the whole text. It
    ''' returns an empty string when there are no select fields or no FROM clause, so an empty
    ''' result means nothing usable could be generated.
    ''' </summary>
    Private Shared Function BuildGeneratedQuery(parsedView As ParsedVdmView, connectionName As String) As String
        Dim selectFields As List(Of String) = BuildSelectFields(parsedView, connectionName)
        If selectFields.Count = 0 Then
            Return ""
        End If

        Dim implicitConditions As New List(Of String)
        ' BuildFromClause appends to implicitConditions, so it has to run before the WHERE list is
        ' built from that list.
        Dim fromClause As String = BuildFromClause(parsedView, connectionName, implicitConditions)
        If String.IsNullOrWhiteSpace(fromClause) Then
            Return ""
        End If

        Dim whereItems As New List(Of String)
        ' Implicit link conditions always come first and are kept whichever filter mode is active.
        whereItems.AddRange(implicitConditions.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))

        ' The two filter sources exclude each other: with AdvancedFilteringOption set, the
        ' free-text filter replaces the filter tree entirely, even when that text is blank.
        If parsedView.AdvancedFilteringOption Then
            Dim advancedFilter As String = NormalizeFilterText(parsedView.AdvancedFiltering)
            If Not String.IsNullOrWhiteSpace(advancedFilter) Then
                whereItems.Add(advancedFilter)
            End If
        Else
            Dim filterClause As String = BuildFilterClause(parsedView.FilterInfoXml,
                                                           parsedView.FieldDataTypes,
                                                           parsedView.Parameters)
            If Not String.IsNullOrWhiteSpace(filterClause) Then
                whereItems.Add(filterClause)
            End If
        End If

        Dim query As New StringBuilder
        query.Append("SELECT ")
        If parsedView.SelectDistinct Then
            query.Append("DISTINCT ")
        End If

        query.Append(String.Join(", ", selectFields))
        query.Append(" FROM ")
        query.Append(fromClause)

        If whereItems.Count > 0 Then
            query.Append(" WHERE ")
            ' Each item is wrapped in parentheses before joining so an OR inside one item cannot
            ' bind across items, e.g. implicit 'o.CustId = c.Id' and filter 'o.Status = 'Open' OR
            ' o.Total > 100' give WHERE (o.CustId = c.Id) AND (o.Status = 'Open' OR o.Total >
            ' 100).
            query.Append(String.Join(" AND ", whereItems.Select(Function(value) $"({value})")))
        End If

        Dim sortClause As String = BuildSortClause(parsedView.SortingInfoXml)
        If Not String.IsNullOrWhiteSpace(sortClause) Then
            query.Append(" ORDER BY ")
            query.Append(sortClause)
        End If

        ' Alias rewriting runs last so it also reaches field names inside the select list, filter
        ' and sort clauses.
        Return ApplyTableAliasesToGeneratedQuery(query.ToString().Trim(), parsedView)
    End Function

    ''' <summary>
    ''' The file-based paths go through this wrapper so each generated query is also written to the
    ''' application log; BuildCurrentViewQueryText calls BuildGeneratedQuery directly instead.
    ''' </summary>
    Private Shared Function BuildGeneratedKnowledgeQuery(parsedView As ParsedVdmView, connectionName As String) As String
        Dim query As String = BuildGeneratedQuery(parsedView, connectionName)
        LogGeneratedQuery(parsedView, connectionName, query)
        Return query
    End Function

    ''' <summary>
    ''' Rewrites table-qualified references to use aliases when UseAliasInQuery is set. Replacements
    ''' run longest table name first so a longer name is handled before a shorter one it contains,
    ''' and tables whose alias equals their name are skipped. Only 'name.' followed by an
    ''' identifier, bracketed or double-quoted name is touched, so the 'Orders o' table reference in
    ''' FROM stays as it is.
    ''' </summary>
    Private Shared Function ApplyTableAliasesToGeneratedQuery(query As String, parsedView As ParsedVdmView) As String
        Dim cleanQuery As String = (If(query, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanQuery) OrElse parsedView Is Nothing OrElse Not parsedView.UseAliasInQuery Then
            Return cleanQuery
        End If

        Dim replacements As List(Of (TableName As String, AliasName As String)) =
            parsedView.ReportTables.
            Where(Function(table) table IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.TableName) AndAlso
                                  Not String.IsNullOrWhiteSpace(table.TableAlias)).
            Select(Function(table) (TableName:=table.TableName.Trim(), AliasName:=table.TableAlias.Trim())).
            Where(Function(item) Not String.Equals(item.TableName, item.AliasName, StringComparison.OrdinalIgnoreCase)).
            OrderByDescending(Function(item) item.TableName.Length).
            ToList()

        For Each item As (TableName As String, AliasName As String) In replacements
            Dim pattern As String = BuildSqlIdentifierReferencePattern(item.TableName)
            If String.IsNullOrWhiteSpace(pattern) Then
                Continue For
            End If

            ' The lookbehind refuses a match preceded by an identifier character, dot, closing
            ' bracket, backtick or double quote, so 'Orders.' inside 'MyOrders.' or 'x.Orders.' is
            ' left alone. Example: table 'dbo.Orders' with alias 'o' turns 'dbo . Orders.Total'
            ' into 'o.Total'.
            cleanQuery = Regex.Replace(cleanQuery,
                                       $"(?<![A-Za-z0-9_$#\].`""]){pattern}\s*\.\s*(?=(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_]))",
                                       $"{item.AliasName}.",
                                       RegexOptions.IgnoreCase)
        Next

        Return cleanQuery.Trim()
    End Function

    ''' <summary>
    ''' Blank queries are not logged. Any error in logging, including a failed connection lookup, is
    ''' swallowed so query generation never fails because of the log.
    ''' </summary>
    Private Shared Sub LogGeneratedQuery(parsedView As ParsedVdmView, connectionName As String, generatedQuery As String)
        If String.IsNullOrWhiteSpace(generatedQuery) Then
            Return
        End If

        Try
            Dim viewName As String = If(parsedView?.ViewName, "")
            Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
            Dim logText As String = $"Generated knowledge query for view '{viewName}' on connection '{connectionName}': {generatedQuery}"

            GlobalVars.WriteLog(GlobalVars.ProcessID, viewName, logText, False, "BuildGeneratedQuery", "Info",
                                BuildGeneratedQueryLogId, connection, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Report fields come first, then MDS-linked fields, each limited to the chosen connection.
    ''' Duplicates are dropped by expression text ignoring case, keeping the first occurrence, so a
    ''' column listed twice appears once in SELECT.
    ''' </summary>
    Private Shared Function BuildSelectFields(parsedView As ParsedVdmView, connectionName As String) As List(Of String)
        Dim selectFields As New List(Of String)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each tableField As ReportField In parsedView.ReportFields
            If Not MatchesConnection(tableField.Connection, connectionName) Then
                Continue For
            End If

            Dim fieldExpression As String = BuildFieldExpression(tableField)
            If String.IsNullOrWhiteSpace(fieldExpression) OrElse Not seen.Add(fieldExpression) Then
                Continue For
            End If

            selectFields.Add(fieldExpression)
        Next

        For Each linkedField As ReportField In parsedView.MdsLinkedFields
            If Not MatchesConnection(linkedField.Connection, connectionName) Then
                Continue For
            End If

            Dim linkedExpression As String = linkedField.Value()
            If String.IsNullOrWhiteSpace(linkedExpression) OrElse Not seen.Add(linkedExpression) Then
                Continue For
            End If

            selectFields.Add(linkedExpression)
        Next

        Return selectFields
    End Function

    ''' <summary>
    ''' A 'Database Function' field is selected as its custom SQL in parentheses, aliased with its
    ''' Field name, e.g. CustomFunction 'UPPER(Name)' and Field 'UName' give '(UPPER(Name)) As
    ''' UName'; other types use field.Value(). Either way the text passes through
    ''' ClientSideFormulas.ProcessVDMReportFields and is trimmed.
    ''' </summary>
    Private Shared Function BuildFieldExpression(field As ReportField) As String
        If field Is Nothing Then
            Return ""
        End If

        Dim fieldValue As String = field.Value()
        If String.Equals(field.Type, "Database Function", StringComparison.OrdinalIgnoreCase) Then
            fieldValue = $"({field.CustomFunction}) As {field.Field}"
        End If

        Return Convert.ToString(ClientSideFormulas.ProcessVDMReportFields(fieldValue), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Builds the FROM text and, as a side effect, appends implicit link conditions for WHERE.
    ''' Tables are those on the chosen connection, or all tables when none match. Without source
    ''' tables the result is a comma list; otherwise links are walked in file order to build join
    ''' chains. includedTables tracks tables by alias or name so each is written once, and leftover
    ''' tables are appended after a comma.
    ''' </summary>
    Private Shared Function BuildFromClause(parsedView As ParsedVdmView, connectionName As String, implicitConditions As IList(Of String)) As String
        Dim tables As List(Of VDMTable) = parsedView.ReportTables.Where(Function(table) MatchesConnection(table.Connection, connectionName)).ToList()
        If tables.Count = 0 Then
            tables = parsedView.ReportTables.ToList()
        End If

        If tables.Count = 0 Then
            Return ""
        End If

        ' No links at all means every table is listed comma-separated, e.g. 'Orders o, Customers
        ' c', with any relation left to the filters.
        If parsedView.SourceTables.Count = 0 Then
            Return String.Join(", ", tables.Select(Function(table) BuildTableReference(table, parsedView.UseAliasInQuery, connectionName)))
        End If

        Dim includedTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim joinSql As New StringBuilder

        For Each sourceTable In parsedView.SourceTables
            If sourceTable Is Nothing OrElse Not MatchesConnection(sourceTable.Connection, connectionName) Then
                Continue For
            End If

            ' Holds the source|destination pair of the join written last, so consecutive links
            ' between the same two tables extend its ON clause instead of adding another join. It
            ' is reset for each source table.
            Dim currentExplicitJoinGroup As String = ""

            For Each link In sourceTable.Links
                Dim primaryTable As VDMTable = ReturnTableByAlias(parsedView, link.SourceTable)
                Dim secondaryTable As VDMTable = ReturnTableByAlias(parsedView, link.DestinationTable)

                If primaryTable Is Nothing OrElse secondaryTable Is Nothing OrElse
                   Not MatchesConnection(primaryTable.Connection, connectionName) OrElse
                   Not MatchesConnection(secondaryTable.Connection, connectionName) Then
                    Continue For
                End If

                ' Implicit links, and below any link whose type has no join keyword, become WHERE
                ' conditions rather than joins.
                If String.Equals(link.Type, "Implicit", StringComparison.OrdinalIgnoreCase) Then
                    implicitConditions.Add(BuildLinkCondition(link))
                    Continue For
                End If

                Dim joinKeyword As String = GetJoinKeyword(link.Type)
                If String.IsNullOrWhiteSpace(joinKeyword) Then
                    implicitConditions.Add(BuildLinkCondition(link))
                    Continue For
                End If

                Dim joinGroupKey As String = $"{link.SourceTable}|{link.DestinationTable}"

                ' The first explicit link opens the chain with both of its tables, e.g. 'Orders o
                ' INNER JOIN Customers c ON o.CustId = c.Id'.
                If joinSql.Length = 0 Then
                    joinSql.Append(BuildTableReference(primaryTable, parsedView.UseAliasInQuery, connectionName))
                    includedTables.Add(GetTableAliasOrName(primaryTable))

                    joinSql.Append(" ")
                    joinSql.Append(joinKeyword)
                    joinSql.Append(" ")
                    joinSql.Append(BuildTableReference(secondaryTable, parsedView.UseAliasInQuery, connectionName))
                    includedTables.Add(GetTableAliasOrName(secondaryTable))

                    joinSql.Append(" ON ")
                    joinSql.Append(BuildLinkCondition(link))

                    currentExplicitJoinGroup = joinGroupKey
                    Continue For
                End If

                ' Same pair as the join written last: the condition is chained onto that ON clause
                ' with this link's operand, e.g. '... ON o.CustId = c.Id AND o.Region = c.Region'.
                If String.Equals(currentExplicitJoinGroup, joinGroupKey, StringComparison.OrdinalIgnoreCase) Then
                    joinSql.Append(" ")
                    joinSql.Append(If(String.IsNullOrWhiteSpace(link.Operand), "AND", link.Operand.Trim().ToUpperInvariant()))
                    joinSql.Append(" ")
                    joinSql.Append(BuildLinkCondition(link))

                ElseIf includedTables.Contains(GetTableAliasOrName(secondaryTable)) Then
                    If includedTables.Contains(GetTableAliasOrName(primaryTable)) Then
                        joinSql.Append(" ")
                        joinSql.Append(If(String.IsNullOrWhiteSpace(link.Operand), "AND", link.Operand.Trim().ToUpperInvariant()))
                        joinSql.Append(" ")
                        joinSql.Append(BuildLinkCondition(link))
                    Else
                        ' The source table joins onto the chain here, so the join side is reversed.
                        joinSql.Append(" ")
                        ' Example: with only Customers in the chain, a Left link from Orders to
                        ' Customers is written 'RIGHT JOIN Orders o ON o.CustId = c.Id'; INNER and
                        ' FULL joins are written unchanged.
                        joinSql.Append(If(joinKeyword = "LEFT JOIN", "RIGHT JOIN", If(joinKeyword = "RIGHT JOIN", "LEFT JOIN", joinKeyword)))
                        joinSql.Append(" ")
                        joinSql.Append(BuildTableReference(primaryTable, parsedView.UseAliasInQuery, connectionName))
                        includedTables.Add(GetTableAliasOrName(primaryTable))

                        joinSql.Append(" ON ")
                        joinSql.Append(BuildLinkCondition(link))
                    End If
                    currentExplicitJoinGroup = joinGroupKey

                Else
                    ' A source table not yet in the chain starts a new comma-separated join group.
                    If Not includedTables.Contains(GetTableAliasOrName(primaryTable)) Then
                        joinSql.Append(", ")
                        joinSql.Append(BuildTableReference(primaryTable, parsedView.UseAliasInQuery, connectionName))
                        includedTables.Add(GetTableAliasOrName(primaryTable))
                    End If

                    ' When the source is already in the chain no comma is written, so the join
                    ' continues the current chain, e.g. a second link Orders to Items of type Left
                    ' appends ' LEFT JOIN Items i ON o.Id = i.OrderId'.
                    joinSql.Append(" ")
                    joinSql.Append(joinKeyword)
                    joinSql.Append(" ")
                    joinSql.Append(BuildTableReference(secondaryTable, parsedView.UseAliasInQuery, connectionName))
                    includedTables.Add(GetTableAliasOrName(secondaryTable))

                    joinSql.Append(" ON ")
                    joinSql.Append(BuildLinkCondition(link))
                    currentExplicitJoinGroup = joinGroupKey
                End If
            Next
        Next

        ' Every link was implicit, of an unknown type or on another connection, so the plain comma
        ' list is used instead.
        If joinSql.Length = 0 Then
            Return String.Join(", ", tables.Select(Function(table) BuildTableReference(table, parsedView.UseAliasInQuery, connectionName)))
        End If

        ' Tables never reached by a join are appended comma-separated so they still appear in the
        ' query.
        Dim remainingTables As List(Of String) = tables.
            Where(Function(table) Not includedTables.Contains(GetTableAliasOrName(table))).
            Select(Function(table) BuildTableReference(table, parsedView.UseAliasInQuery, connectionName)).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()

        If remainingTables.Count > 0 Then
            joinSql.Append(", ")
            joinSql.Append(String.Join(", ", remainingTables))
        End If

        Return joinSql.ToString().Trim()
    End Function

    ''' <summary>
    ''' Renders one table for FROM or a join. A command table becomes its SQL in parentheses
    ''' followed by its alias, or its name when it has no alias, written without AS when the
    ''' connection type is Oracle; useAliasInQuery is not consulted for it. A normal table gets
    ''' 'name alias' only when aliases are on and the connection type is not 'Rocket U2'.
    ''' </summary>
    Private Shared Function BuildTableReference(table As VDMTable, useAliasInQuery As Boolean, connectionName As String) As String
        If table Is Nothing Then
            Return ""
        End If

        Dim tableName As String
        If table.CommandTable AndAlso Not String.IsNullOrWhiteSpace(table.CommandText) Then
            tableName = $"({table.CommandText.Trim()})"

            Dim connectionType As String = GetConnectionType(connectionName)
            Dim tableAlias As String = GetTableAliasOrName(table)
            If Not String.IsNullOrWhiteSpace(tableAlias) Then
                If String.Equals(connectionType, "Oracle", StringComparison.OrdinalIgnoreCase) Then
                    tableName &= $" {tableAlias}"
                Else
                    tableName &= $" As {tableAlias}"
                End If
            End If

            Return tableName
        End If

        If Not useAliasInQuery Then
            Return table.TableName
        End If

        Dim [alias] As String = GetTableAliasOrName(table)
        If String.IsNullOrWhiteSpace([alias]) Then
            Return table.TableName
        End If

        If String.Equals(GetConnectionType(connectionName), "Rocket U2", StringComparison.OrdinalIgnoreCase) Then
            Return table.TableName
        End If

        Return $"{table.TableName} {[alias]}".Trim()
    End Function

    ''' <summary>
    ''' Uses the table text exactly as written on the link line, alias or name; alias rewriting in
    ''' BuildGeneratedQuery can later turn table-name prefixes into aliases.
    ''' </summary>
    Private Shared Function BuildLinkCondition(link As VDMTableLink) As String
        Return $"{link.SourceTable}.{link.SourceField} = {link.DestinationTable}.{link.DestinationField}"
    End Function

    ''' <summary>
    ''' Maps stored link types to SQL join keywords, ignoring case under Option Compare Text. An
    ''' empty result tells BuildFromClause to treat the link as a WHERE condition.
    ''' </summary>
    Private Shared Function GetJoinKeyword(linkType As String) As String
        Select Case (If(linkType, "")).Trim()
            Case "Equal"
                Return "INNER JOIN"
            Case "Left"
                Return "LEFT JOIN"
            Case "Right"
                Return "RIGHT JOIN"
            Case "Full"
                Return "FULL JOIN"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Turns the saved filter tree XML into a WHERE fragment. The first element named Nodes
    ''' anywhere in the document is the tree root and its direct Node children are the top level.
    ''' Any exception while parsing or formatting yields an empty string, so a malformed filter
    ''' drops the filter instead of failing the query.
    ''' </summary>
    Private Shared Function BuildFilterClause(filterInfoXml As String, fieldDataTypes As IDictionary(Of String, Integer), parameters As IEnumerable(Of ViewParameter)) As String
        If String.IsNullOrWhiteSpace(filterInfoXml) Then
            Return ""
        End If

        Try
            Dim filterDoc As XDocument = XDocument.Parse(filterInfoXml)
            Dim treeRoot As XElement = filterDoc.Descendants().FirstOrDefault(Function(element) String.Equals(element.Name.LocalName, "Nodes", StringComparison.OrdinalIgnoreCase))

            If treeRoot Is Nothing Then
                Return ""
            End If

            Dim nodes As IEnumerable(Of ParsedFilterNode) =
                treeRoot.Elements().
                Where(Function(element) String.Equals(element.Name.LocalName, "Node", StringComparison.OrdinalIgnoreCase)).
                Select(Function(element) ParseFilterNode(element, fieldDataTypes))

            Return BuildCombinedFilterClause(nodes.Where(Function(node) node IsNot Nothing).ToList(), parameters)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads one filter row: cell 0 is the field, 1 the operator name, 2 the raw value, 3 the
    ''' operand (AND when blank) and 5 the enabled flag (True when missing or not a boolean); cell 4
    ''' is not read. A missing or non-numeric Id becomes 0. Nested Node elements become children,
    ''' parsed recursively with the same data type map.
    ''' </summary>
    Private Shared Function ParseFilterNode(element As XElement, fieldDataTypes As IDictionary(Of String, Integer)) As ParsedFilterNode
        Dim nodeId As Integer
        Integer.TryParse(element.Attribute("Id")?.Value, nodeId)

        Dim nodeData As XElement = element.Elements().FirstOrDefault(Function(node) String.Equals(node.Name.LocalName, "NodeData", StringComparison.OrdinalIgnoreCase))
        Dim cells As List(Of String) =
            If(nodeData Is Nothing,
               New List(Of String)(),
               nodeData.Elements().
                   Where(Function(node) String.Equals(node.Name.LocalName, "Cell", StringComparison.OrdinalIgnoreCase)).
                   Select(Function(node) node.Value).
                   ToList())

        Dim filterNode As New ParsedFilterNode With {
            .Id = nodeId,
            .FieldName = GetCell(cells, 0),
            .Operator = GetCell(cells, 1),
            .RawValue = GetCell(cells, 2),
            .Operand = If(String.IsNullOrWhiteSpace(GetCell(cells, 3)), "AND", GetCell(cells, 3)),
            .Enabled = ParseBooleanOrDefault(GetCell(cells, 5), True),
            .DataTypeIndex = ResolveFilterFieldDataType(GetCell(cells, 0), fieldDataTypes)
        }

        For Each childElement As XElement In element.Elements().Where(Function(childNode) String.Equals(childNode.Name.LocalName, "Node", StringComparison.OrdinalIgnoreCase))
            Dim child As ParsedFilterNode = ParseFilterNode(childElement, fieldDataTypes)
            If child IsNot Nothing Then
                filterNode.Children.Add(child)
            End If
        Next

        Return filterNode
    End Function

    ''' <summary>
    ''' Sorts siblings by Id and joins their clauses using each node's own operand, dropping the
    ''' operand of the first non-empty clause. Example: Id 1 'Status Equals Open' and Id 2 with
    ''' operand 'or' and 'Total Greater than 100' give "Status = 'Open' OR Total &gt; 100". Empty
    ''' clauses are skipped without leaving a dangling operand.
    ''' </summary>
    Private Shared Function BuildCombinedFilterClause(nodes As IEnumerable(Of ParsedFilterNode), parameters As IEnumerable(Of ViewParameter)) As String
        Dim clauses As New List(Of String)

        For Each node As ParsedFilterNode In nodes.OrderBy(Function(value) value.Id)
            Dim clause As String = BuildFilterNodeClause(node, parameters)
            If String.IsNullOrWhiteSpace(clause) Then
                Continue For
            End If

            If clauses.Count = 0 Then
                clauses.Add(clause)
                Continue For
            End If

            Dim operand As String = If(String.IsNullOrWhiteSpace(node.Operand), "AND", node.Operand.Trim().ToUpperInvariant())
            clauses.Add($"{operand} {clause}")
        Next

        Return String.Join(" ", clauses).Trim()
    End Function

    ''' <summary>
    ''' A node with children is a group: its own field, operator and enabled cells are not used and
    ''' the combined child clause is parenthesised. A leaf gives an empty string when disabled,
    ''' without a field, with an unknown operator, or with a value that formats to nothing, and it
    ''' then drops out of the combination.
    ''' </summary>
    Private Shared Function BuildFilterNodeClause(node As ParsedFilterNode, parameters As IEnumerable(Of ViewParameter)) As String
        If node Is Nothing Then
            Return ""
        End If

        If node.Children.Count > 0 Then
            Dim childClause As String = BuildCombinedFilterClause(node.Children, parameters)
            If String.IsNullOrWhiteSpace(childClause) Then
                Return ""
            End If

            Return $"({childClause})"
        End If

        If Not node.Enabled OrElse String.IsNullOrWhiteSpace(node.FieldName) Then
            Return ""
        End If

        Dim mappedOperator As String = MapFilterOperator(node.Operator)
        If String.IsNullOrWhiteSpace(mappedOperator) Then
            Return ""
        End If

        ' Null tests take no value, so the raw value cell is not read.
        If mappedOperator = "IS NULL" OrElse mappedOperator = "IS NOT NULL" Then
            Return $"{node.FieldName} {mappedOperator}"
        End If

        Dim formattedValue As String = FormatFilterValue(node.Operator, node.RawValue, node.DataTypeIndex, parameters)
        If String.IsNullOrWhiteSpace(formattedValue) Then
            Return ""
        End If

        Return $"{node.FieldName} {mappedOperator} {formattedValue}"
    End Function

    ''' <summary>
    ''' Translates operator names from the filter tree to SQL; matching ignores case under Option
    ''' Compare Text and unknown names give an empty string. The start, end and contain variants
    ''' share LIKE or NOT LIKE, and FormatFilterValue adds the wildcards.
    ''' </summary>
    Private Shared Function MapFilterOperator(operatorName As String) As String
        Select Case (If(operatorName, "")).Trim()
            Case "Equals"
                Return "="
            Case "Does not equal"
                Return "<>"
            Case "Less than"
                Return "<"
            Case "Less than or equal to"
                Return "<="
            Case "Greater than"
                Return ">"
            Case "Greater than or equal to"
                Return ">="
            Case "Is any of"
                Return "IN"
            Case "Is none of"
                Return "NOT IN"
            Case "Starts with", "Ends with", "Contains"
                Return "LIKE"
            Case "Does not start with", "Does not end with", "Does not contain"
                Return "NOT LIKE"
            Case "Is null"
                Return "IS NULL"
            Case "Is not null"
                Return "IS NOT NULL"
            Case "Is between"
                Return "BETWEEN"
            Case "Is not between"
                Return "NOT BETWEEN"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Formats the value side for the operator. Pattern operators add % wildcards and quote, e.g.
    ''' Contains with abc gives '%abc%'. List operators format each item and wrap them in
    ''' parentheses; range operators need two comma-separated bounds; everything else is one scalar.
    ''' '&lt;br/&gt;' in the raw value becomes a line break first, and a blank value yields an empty
    ''' string.
    ''' </summary>
    Private Shared Function FormatFilterValue(operatorName As String, rawValue As String, dataTypeIndex As Integer, parameters As IEnumerable(Of ViewParameter)) As String
        Dim value As String = NormalizeVdmInlineText(rawValue)
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Select Case (If(operatorName, "")).Trim()
            Case "Starts with", "Does not start with"
                Return QuoteFilterValue($"{value}%")

            Case "Ends with", "Does not end with"
                Return QuoteFilterValue($"%{value}")

            Case "Contains", "Does not contain"
                Return QuoteFilterValue($"%{value}%")

            Case "Is any of", "Is none of"
                ' SplitFilterListValues respects single quotes, so 'a,b' stays one item; each item
                ' is then formatted with the field's data type, e.g. '1, 2, x' gives (1, 2, 'x').
                Dim listValues As List(Of String) = SplitFilterListValues(value).
                    Select(Function(item) FormatScalarFilterValue(item.Trim(), dataTypeIndex)).
                    Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                    ToList()
                If listValues.Count = 0 Then
                    Return ""
                End If

                ' A lone placeholder for a parameter whose Type is IN is returned without
                ' parentheses, e.g. '?Regions?' gives 'IN ?Regions?' rather than 'IN (?Regions?)'.
                If listValues.Count = 1 AndAlso IsRuntimeParenthesizedInParameterPlaceholder(listValues(0), parameters) Then
                    Return listValues(0)
                End If

                Return $"({String.Join(", ", listValues)})"

            Case "Is between", "Is not between"
                ' Bounds are split on plain commas, not quote-aware; fewer than two usable items
                ' gives no clause and only the first two are used, e.g. '1, 10' gives '1 AND 10'.
                Dim rangeValues As List(Of String) = value.
                    Split(","c).
                    Select(Function(item) FormatScalarFilterValue(item.Trim(), dataTypeIndex)).
                    Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                    ToList()
                If rangeValues.Count < 2 Then
                    Return ""
                End If

                Return $"{rangeValues(0)} AND {rangeValues(1)}"

            Case Else
                Return FormatScalarFilterValue(value, dataTypeIndex)

        End Select
    End Function

    ''' <summary>
    ''' True when the value is exactly one '?name?' placeholder, optionally in parentheses, and a
    ''' parameter with that name, compared without question marks or case, has Type IN.
    ''' </summary>
    Private Shared Function IsRuntimeParenthesizedInParameterPlaceholder(value As String, parameters As IEnumerable(Of ViewParameter)) As Boolean
        If parameters Is Nothing Then
            Return False
        End If

        Dim parameterName As String = NormalizeParameterPlaceholderName(value)
        If String.IsNullOrWhiteSpace(parameterName) Then
            Return False
        End If

        Return parameters.Any(Function(parameter)
                                  Return parameter IsNot Nothing AndAlso
                                         String.Equals(NormalizeParameterPlaceholderName(parameter.Name), parameterName,
                                                       StringComparison.OrdinalIgnoreCase) AndAlso
                                         IsRuntimeParenthesizedInParameterType(parameter.Type)
                              End Function)
    End Function

    ''' <summary>
    ''' Whitespace runs are collapsed before comparing, so ' in ' matches while 'NOT IN' does not.
    ''' </summary>
    Private Shared Function IsRuntimeParenthesizedInParameterType(parameterType As String) As Boolean
        Return String.Equals(Regex.Replace((If(parameterType, "")).Trim(), "\s+", " "),
                             "IN", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Extracts the name from '?name?' after removing one enclosing pair of parentheses, e.g.
    ''' '(?Regions?)' gives 'Regions'. Extra text around it or a '?' inside the name gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function NormalizeParameterPlaceholderName(value As String) As String
        Dim match As Match = Regex.Match(StripEnclosingListParentheses((If(value, "")).Trim()), "^\?([^?]+)\?$")
        If Not match.Success Then
            Return ""
        End If

        Return match.Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Looks the filter field up in the data type map: the exact text first, then the part after
    ''' the last dot, e.g. 'x.OrderDate' falls back to the bare 'OrderDate' key. Returns 0 when
    ''' nothing matches or the map is empty.
    ''' </summary>
    Private Shared Function ResolveFilterFieldDataType(fieldName As String, fieldDataTypes As IDictionary(Of String, Integer)) As Integer
        If fieldDataTypes Is Nothing OrElse fieldDataTypes.Count = 0 Then
            Return 0
        End If

        Dim cleanFieldName As String = (If(fieldName, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanFieldName) Then
            Return 0
        End If

        Dim dataTypeIndex As Integer
        If fieldDataTypes.TryGetValue(cleanFieldName, dataTypeIndex) Then
            Return dataTypeIndex
        End If

        Dim lastDotIndex As Integer = cleanFieldName.LastIndexOf("."c)
        If lastDotIndex >= 0 AndAlso lastDotIndex < cleanFieldName.Length - 1 AndAlso
           fieldDataTypes.TryGetValue(cleanFieldName.Substring(lastDotIndex + 1), dataTypeIndex) Then
            Return dataTypeIndex
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Type index 2 is sent through date formatting; when that cannot produce a date literal, or
    ''' for any other index, the value is quoted by the general rules.
    ''' </summary>
    Private Shared Function FormatScalarFilterValue(value As String, dataTypeIndex As Integer) As String
        If dataTypeIndex = 2 Then
            Dim formattedDate As String = FormatDateFilterValue(value)
            If Not String.IsNullOrWhiteSpace(formattedDate) Then
                Return formattedDate
            End If
        End If

        Return QuoteFilterValue(value)
    End Function

    ''' <summary>
    ''' Values starting with '@' or containing '?' pass through untouched. Otherwise surrounding
    ''' single quotes and # are trimmed and the text is parsed with the current culture, then the
    ''' invariant culture; success gives a quoted yyyy-MM-dd literal with the time dropped, failure
    ''' gives an empty string so the caller falls back to plain quoting.
    ''' </summary>
    Private Shared Function FormatDateFilterValue(value As String) As String
        Dim cleanValue As String = (If(value, "")).Trim()

        If String.IsNullOrWhiteSpace(cleanValue) Then
            Return ""
        End If

        If cleanValue.StartsWith("@", StringComparison.Ordinal) OrElse cleanValue.Contains("?") Then
            Return cleanValue
        End If

        Dim literalValue As String = cleanValue.Trim("'"c, "#"c)
        Dim parsedDate As Date

        If Date.TryParse(literalValue, CultureInfo.CurrentCulture, DateTimeStyles.None, parsedDate) OrElse
           Date.TryParse(literalValue, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
            Return $"'{parsedDate.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}'"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Splits a list on commas outside single quotes after removing enclosing parentheses. A
    ''' doubled quote inside a quoted item stays as an escaped quote and does not end the item.
    ''' Example: "'a,b', 'c''d', 3" gives 'a,b' and 'c''d' with their quotes kept, then 3. Items are
    ''' trimmed and blanks dropped.
    ''' </summary>
    Private Shared Function SplitFilterListValues(rawValue As String) As List(Of String)
        Dim cleanValue As String = StripEnclosingListParentheses(NormalizeVdmInlineText(rawValue))
        Dim items As New List(Of String)

        If String.IsNullOrWhiteSpace(cleanValue) Then
            Return items
        End If

        Dim sb As New StringBuilder
        Dim inQuotes As Boolean = False

        For i As Integer = 0 To cleanValue.Length - 1
            Dim current As Char = cleanValue(i)

            If current = "'"c Then
                sb.Append(current)
                If inQuotes AndAlso i + 1 < cleanValue.Length AndAlso cleanValue(i + 1) = "'"c Then
                    sb.Append(cleanValue(i + 1))
                    ' Skips the second quote of the pair; changing the For loop variable inside a
                    ' VB loop carries into the next iteration.
                    i += 1
                Else
                    inQuotes = Not inQuotes
                End If

            ElseIf current = ","c AndAlso Not inQuotes Then
                items.Add(sb.ToString().Trim())
                sb.Clear()

            Else
                sb.Append(current)
            End If
        Next

        items.Add(sb.ToString().Trim())
        Return items.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
    End Function

    ''' <summary>
    ''' Removes one outer pair of parentheses only when the opening one closes at the last
    ''' character, ignoring parentheses inside single quotes. '(1, 2)' becomes '1, 2', while '(a) OR
    ''' (b)' is unchanged because depth returns to 0 before the end. Unbalanced text is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function StripEnclosingListParentheses(value As String) As String
        Dim cleanValue As String = (If(value, "")).Trim()
        If cleanValue.Length < 2 OrElse cleanValue(0) <> "("c OrElse cleanValue(cleanValue.Length - 1) <> ")"c Then
            Return cleanValue
        End If

        Dim depth As Integer = 0
        Dim inQuotes As Boolean = False

        For i As Integer = 0 To cleanValue.Length - 1
            Dim current As Char = cleanValue(i)

            If current = "'"c Then
                If inQuotes AndAlso i + 1 < cleanValue.Length AndAlso cleanValue(i + 1) = "'"c Then
                    i += 1
                Else
                    inQuotes = Not inQuotes
                End If
            ElseIf Not inQuotes Then
                If current = "("c Then
                    depth += 1
                ElseIf current = ")"c Then
                    depth -= 1
                    If depth = 0 AndAlso i < cleanValue.Length - 1 Then
                        Return cleanValue
                    End If
                End If
            End If
        Next

        If depth = 0 Then
            Return cleanValue.Substring(1, cleanValue.Length - 2).Trim()
        End If

        Return cleanValue
    End Function

    ''' <summary>
    ''' Decides whether a scalar goes out bare or quoted. Parameter references ('@' prefix or any
    ''' '?') pass through, numbers and booleans are bare, text already in single quotes is kept, and
    ''' anything else is quoted with inner apostrophes doubled.
    ''' </summary>
    Private Shared Function QuoteFilterValue(value As String) As String
        Dim cleanValue As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanValue) Then
            Return ""
        End If

        If cleanValue.StartsWith("@", StringComparison.Ordinal) OrElse cleanValue.Contains("?") Then
            Return cleanValue
        End If

        Dim numericValue As Double
        ' Only plain numbers are emitted bare. A current-culture decimal is written with an
        ' invariant decimal point, and values such as "1,000" or currency amounts are quoted.
        If Double.TryParse(cleanValue, NumberStyles.Float, CultureInfo.InvariantCulture, numericValue) Then
            Return cleanValue
        End If

        If Double.TryParse(cleanValue, NumberStyles.Float, CultureInfo.CurrentCulture, numericValue) Then
            Return numericValue.ToString("R", CultureInfo.InvariantCulture)
        End If

        Dim booleanValue As Boolean
        ' Boolean.TryParse accepts True or False in any case, and the value is written bare as
        ' TRUE or FALSE.
        If Boolean.TryParse(cleanValue, booleanValue) Then
            Return cleanValue.ToUpperInvariant()
        End If

        ' Text already wrapped in single quotes is returned as it stands, without doubling any
        ' inner quotes.
        If cleanValue.StartsWith("'") AndAlso cleanValue.EndsWith("'") Then
            Return cleanValue
        End If

        ' Example: O'Brien becomes 'O''Brien'.
        Return $"'{cleanValue.Replace("'", "''")}'"
    End Function

    ''' <summary>
    ''' Builds ORDER BY from the sorting XML. Every Node element at any depth is one sort item; cell
    ''' 0 is the field and cell 1 the direction, where anything but DESC, ignoring case, becomes
    ''' ASC. Items without a field are dropped, and malformed XML gives no sort at all.
    ''' </summary>
    Private Shared Function BuildSortClause(sortingInfoXml As String) As String
        If String.IsNullOrWhiteSpace(sortingInfoXml) Then
            Return ""
        End If

        Try
            Dim sortDoc As XDocument = XDocument.Parse(sortingInfoXml)
            Dim sortItems As List(Of String) = sortDoc.Descendants().
                Where(Function(element) element.Name.LocalName = "Node").
                Select(Function(element)
                           Dim cells As List(Of String) = element.Descendants().
                               Where(Function(node) node.Name.LocalName = "Cell").
                               Select(Function(node) node.Value).
                               ToList()

                           Dim fieldName As String = GetCell(cells, 0).Trim()
                           Dim direction As String = GetCell(cells, 1).Trim().ToUpperInvariant()

                           If String.IsNullOrWhiteSpace(fieldName) Then
                               Return ""
                           End If

                           If direction <> "DESC" Then
                               direction = "ASC"
                           End If

                           Return $"{fieldName} {direction}"
                       End Function).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                ToList()

            Return String.Join(", ", sortItems)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-blank section among the marker pairs, in the order they are passed.
    ''' </summary>
    Private Shared Function ExtractFirstAvailableSection(lines As IList(Of String), ParamArray markers() As Tuple(Of String, String)) As String
        For Each marker In markers
            Dim sectionValue As String = ExtractVdmSection(lines, marker.Item1, marker.Item2)
            If Not String.IsNullOrWhiteSpace(sectionValue) Then
                Return sectionValue
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Collects '!!Expression!!' lines. After the marker is removed the '!!' fields are name,
    ''' detail flag, summary flag, expression and data type; lines with fewer than five fields are
    ''' skipped, and flags that are not booleans become False. The list then goes through
    ''' ConnectionKnowledgeStore.NormalizeEmbeddedExpressions.
    ''' </summary>
    Private Shared Function ParseEmbeddedExpressions(lines As IList(Of String)) As List(Of KnowledgeEmbeddedExpression)
        Dim expressions As New List(Of KnowledgeEmbeddedExpression)

        If lines Is Nothing OrElse lines.Count = 0 Then
            Return expressions
        End If

        For Each line As String In lines
            If String.IsNullOrWhiteSpace(line) OrElse Not line.StartsWith("!!Expression!!", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim parts() As String = line.
                Replace("!!Expression!!", "").
                Split(New String() {"!!"}, StringSplitOptions.None)

            If parts.Length < 5 Then
                Continue For
            End If

            expressions.Add(New KnowledgeEmbeddedExpression With {
                .Source = "VDM",
                .Name = NormalizeVdmInlineText(parts(0)),
                .DetailExpression = ParseBooleanOrDefault(parts(1), False),
                .SummaryExpression = ParseBooleanOrDefault(parts(2), False),
                .Expression = NormalizeVdmInlineText(parts(3)),
                .DataType = NormalizeVdmInlineText(parts(4))
            })
        Next

        Return ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(expressions)
    End Function

    ''' <summary>
    ''' Concatenates expressions in a fixed order, file lines then finished-report fields then
    ''' visualize fields, and passes the combined list through
    ''' ConnectionKnowledgeStore.NormalizeEmbeddedExpressions once more.
    ''' </summary>
    Private Shared Function BuildImportedExpressions(vdmExpressions As IEnumerable(Of KnowledgeEmbeddedExpression),
                                             finishedReportXml As String,
                                             visualizeXml As String) As List(Of KnowledgeEmbeddedExpression)
        Dim expressions As New List(Of KnowledgeEmbeddedExpression)

        If vdmExpressions IsNot Nothing Then
            expressions.AddRange(vdmExpressions)
        End If

        expressions.AddRange(ExtractFinishedReportCalculatedFields(finishedReportXml))
        expressions.AddRange(ExtractVisualizeCalculatedFields(visualizeXml))

        Return ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(expressions)
    End Function

    ''' <summary>
    ''' Any element whose name contains 'CalculatedField' is a candidate, container elements
    ''' included; those without an expression are dropped by BuildCalculatedExpression. Attributes
    ''' win over child elements and FieldType over DataType. Malformed XML gives an empty list.
    ''' </summary>
    Private Shared Function ExtractFinishedReportCalculatedFields(layoutXml As String) As List(Of KnowledgeEmbeddedExpression)
        Dim expressions As New List(Of KnowledgeEmbeddedExpression)

        If String.IsNullOrWhiteSpace(layoutXml) Then
            Return expressions
        End If

        Dim layoutDoc As XDocument
        Try
            layoutDoc = XDocument.Parse(layoutXml, LoadOptions.PreserveWhitespace)
        Catch
            Return expressions
        End Try

        For Each element As XElement In layoutDoc.Descendants().
            Where(Function(node) node.Name.LocalName.IndexOf("CalculatedField", StringComparison.OrdinalIgnoreCase) >= 0)

            Dim expression As KnowledgeEmbeddedExpression = BuildCalculatedExpression(
                "Finished Report",
                GetAttributeValue(element, "Name"),
                FirstNonEmpty(GetAttributeValue(element, "Expression"), GetElementValue(element, "Expression")),
                FirstNonEmpty(GetAttributeValue(element, "FieldType"), GetAttributeValue(element, "DataType"),
                              GetElementValue(element, "FieldType"), GetElementValue(element, "DataType")))

            If expression IsNot Nothing Then
                expressions.Add(expression)
            End If
        Next

        Return expressions
    End Function

    Private Shared Function ExtractVisualizeCalculatedFields(layoutXml As String) As List(Of KnowledgeEmbeddedExpression)
        Dim expressions As New List(Of KnowledgeEmbeddedExpression)

        If String.IsNullOrWhiteSpace(layoutXml) Then
            Return expressions
        End If

        Dim layoutDoc As XDocument
        Try
            layoutDoc = XDocument.Parse(layoutXml, LoadOptions.PreserveWhitespace)
        Catch
            Return expressions
        End Try

        ' Every element is checked: it needs an expression (Expression or ExpressionDataMember,
        ' attribute before child) and a name containing Measure, Dimension or Field. The field
        ' name falls back through Name, DataMember and UniqueName to the element's own name.
        For Each element As XElement In layoutDoc.Descendants()
            Dim expressionText As String = FirstNonEmpty(
                GetAttributeValue(element, "Expression"),
                GetAttributeValue(element, "ExpressionDataMember"),
                GetElementValue(element, "Expression"),
                GetElementValue(element, "ExpressionDataMember"))

            If String.IsNullOrWhiteSpace(expressionText) Then
                Continue For
            End If

            Dim nodeName As String = element.Name.LocalName
            If nodeName.IndexOf("Measure", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               nodeName.IndexOf("Dimension", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               nodeName.IndexOf("Field", StringComparison.OrdinalIgnoreCase) < 0 Then
                Continue For
            End If

            Dim fieldName As String = FirstNonEmpty(
                GetAttributeValue(element, "Name"),
                GetAttributeValue(element, "DataMember"),
                GetAttributeValue(element, "UniqueName"),
                nodeName)

            Dim dataType As String = FirstNonEmpty(
                GetAttributeValue(element, "DataType"),
                GetAttributeValue(element, "SummaryType"),
                GetElementValue(element, "DataType"))

            Dim expression As KnowledgeEmbeddedExpression = BuildCalculatedExpression("Visualize", fieldName, expressionText, dataType)
            If expression IsNot Nothing Then
                expressions.Add(expression)
            End If
        Next

        Return expressions
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank expression so callers can skip it; name, expression and data
    ''' type have '&lt;br/&gt;' turned into line breaks and are trimmed.
    ''' </summary>
    Private Shared Function BuildCalculatedExpression(source As String, name As String, expressionText As String, dataType As String) As KnowledgeEmbeddedExpression
        Dim cleanExpression As String = NormalizeVdmInlineText(expressionText)
        If String.IsNullOrWhiteSpace(cleanExpression) Then
            Return Nothing
        End If

        Return New KnowledgeEmbeddedExpression With {
            .Source = source,
            .Name = NormalizeVdmInlineText(name),
            .Expression = cleanExpression,
            .DataType = NormalizeVdmInlineText(dataType)
        }
    End Function

    ''' <summary>
    ''' Attribute lookup uses the exact name, so case matters here, unlike GetElementValue, which
    ''' compares child names ignoring case.
    ''' </summary>
    Private Shared Function GetAttributeValue(element As XElement, attributeName As String) As String
        If element Is Nothing OrElse String.IsNullOrWhiteSpace(attributeName) Then
            Return ""
        End If

        Return If(element.Attribute(attributeName)?.Value, "").Trim()
    End Function

    Private Shared Function GetElementValue(element As XElement, childLocalName As String) As String
        If element Is Nothing OrElse String.IsNullOrWhiteSpace(childLocalName) Then
            Return ""
        End If

        Dim child As XElement = element.Elements().
            FirstOrDefault(Function(node) String.Equals(node.Name.LocalName, childLocalName, StringComparison.OrdinalIgnoreCase))
        If child Is Nothing Then
            Return ""
        End If

        Return If(child.Value, "").Trim()
    End Function

    ''' <summary>
    ''' Returns the first value that is not null or whitespace, trimmed, or an empty string when
    ''' there is none.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values() As String) As String
        If values Is Nothing Then
            Return ""
        End If

        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Cleans a layout before it is stored: serialized resource blocks are first cut out as text,
    ''' then the XML is parsed and dashboard text boxes (when asked), picture and image nodes, and
    ''' remaining resource nodes are removed. If the text does not parse, the text-level cleanup is
    ''' still returned.
    ''' </summary>
    Private Shared Function FilterImportedLayoutXml(layoutXml As String, removeDashboardTextBoxes As Boolean) As String
        Dim cleanLayout As String = (If(layoutXml, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanLayout) Then
            Return ""
        End If

        cleanLayout = RemoveLegacyCodeDomResourceBlocks(cleanLayout)

        Try
            Dim layoutDoc As XDocument = XDocument.Parse(cleanLayout, LoadOptions.PreserveWhitespace)
            ' Matches are collected into a list before removal so the Descendants enumeration is
            ' not altered while it is being walked.
            Dim nodesToRemove As List(Of XElement) = layoutDoc.Descendants().
                Where(Function(element) _
                    IsDashboardTextBoxNode(element, removeDashboardTextBoxes) OrElse
                    IsPictureBoxNode(element) OrElse
                    IsLegacyCodeDomResourceNode(element)).
                ToList()

            For Each element As XElement In nodesToRemove
                element.Remove()
            Next

            ' XDocument.ToString leaves out any XML declaration the layout had.
            Return layoutDoc.ToString().Trim()
        Catch
            Return cleanLayout
        End Try
    End Function

    ''' <summary>
    ''' Line-based removal that works even when the layout would not parse as XML. It runs only when
    ''' the serialized resource name appears; from a start line it drops every line up to and
    ''' including the next line containing '&lt;/Resource&gt;', and it also drops single lines
    ''' referring to that name's resource string or resource manager. Line endings are normalised
    ''' and rejoined with Environment.NewLine.
    ''' </summary>
    Private Shared Function RemoveLegacyCodeDomResourceBlocks(layoutText As String) As String
        If String.IsNullOrWhiteSpace(layoutText) OrElse
           layoutText.IndexOf("XtraReportSerialization.XtraReport", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return If(layoutText, "")
        End If

        Dim sourceLines() As String = layoutText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
        Dim cleanedLines As New List(Of String)
        Dim isInsideLegacyResourceBlock As Boolean = False

        For Each line As String In sourceLines
            If isInsideLegacyResourceBlock Then
                If line.IndexOf("</Resource>", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    isInsideLegacyResourceBlock = False
                End If
                Continue For
            End If

            If IsLegacyCodeDomResourceStart(line) Then
                isInsideLegacyResourceBlock = True
                Continue For
            End If

            If IsLegacyCodeDomResourceManagerLine(line) Then
                Continue For
            End If

            cleanedLines.Add(line)
        Next

        Return String.Join(Environment.NewLine, cleanedLines).Trim()
    End Function

    ''' <summary>
    ''' A start line needs both an opening Resource tag and the exact Name attribute text for the
    ''' serialized resource.
    ''' </summary>
    Private Shared Function IsLegacyCodeDomResourceStart(line As String) As Boolean
        Dim cleanLine As String = If(line, "")

        Return cleanLine.IndexOf("<Resource", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               cleanLine.IndexOf("Name=""XtraReportSerialization.XtraReport""",
                                 StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function IsLegacyCodeDomResourceManagerLine(line As String) As Boolean
        Dim cleanLine As String = If(line, "")

        Return cleanLine.IndexOf("XtraReportSerialization.XtraReport",
                                 StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               (cleanLine.IndexOf("_resourceString", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                cleanLine.IndexOf("XRResourceManager.GetResourceFor",
                                  StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' XML-level counterpart for Resource elements whose Name attribute equals the serialized
    ''' resource name, ignoring case.
    ''' </summary>
    Private Shared Function IsLegacyCodeDomResourceNode(element As XElement) As Boolean
        If element Is Nothing OrElse Not String.Equals(element.Name.LocalName, "Resource",
                                                      StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return String.Equals(element.Attribute("Name")?.Value,
                             "XtraReportSerialization.XtraReport", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Matches elements whose ComponentName contains 'textBoxDashboardItem', ignoring case, but
    ''' only when removal was requested.
    ''' </summary>
    Private Shared Function IsDashboardTextBoxNode(element As XElement, removeDashboardTextBoxes As Boolean) As Boolean
        If Not removeDashboardTextBoxes OrElse element Is Nothing Then
            Return False
        End If

        Dim componentName As String = element.Attribute("ComponentName")?.Value
        If String.IsNullOrWhiteSpace(componentName) Then
            Return False
        End If

        Return componentName.IndexOf("textBoxDashboardItem", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' An element counts as an image if its name contains PictureBox, its ControlType contains
    ''' XRPictureBox, its ComponentName contains imageDashboardItem, its ImageSource starts with
    ''' 'img,', it is named ImageData, or it has a direct ImageData child; in the last case the
    ''' whole parent element is removed.
    ''' </summary>
    Private Shared Function IsPictureBoxNode(element As XElement) As Boolean
        If element Is Nothing Then
            Return False
        End If

        If element.Name.LocalName.IndexOf("PictureBox", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Dim controlType As String = element.Attribute("ControlType")?.Value
        If Not String.IsNullOrWhiteSpace(controlType) AndAlso
           controlType.IndexOf("XRPictureBox", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Dim componentName As String = element.Attribute("ComponentName")?.Value
        If Not String.IsNullOrWhiteSpace(componentName) AndAlso
           componentName.IndexOf("imageDashboardItem", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Dim imageSource As String = element.Attribute("ImageSource")?.Value
        If Not String.IsNullOrWhiteSpace(imageSource) AndAlso
           imageSource.StartsWith("img,", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(element.Name.LocalName, "ImageData", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If element.Elements().Any(Function(child) String.Equals(child.Name.LocalName, "ImageData",
                                                               StringComparison.OrdinalIgnoreCase)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Prefers the RTF notes section converted to plain text; when that is missing or converts to
    ''' nothing, field 2 of the first VDMNotes record is used. Returns an empty string when neither
    ''' exists.
    ''' </summary>
    Private Shared Function ExtractReadableNotes(lines As IList(Of String)) As String
        Dim notesRtf As String = ExtractVdmSection(lines, "StartNotesInfo", "EndNotesInfo")
        If Not String.IsNullOrWhiteSpace(notesRtf) Then
            Dim richText As String = ConvertRtfToPlainText(notesRtf)
            If Not String.IsNullOrWhiteSpace(richText) Then
                Return richText
            End If
        End If

        For Each line As String In lines
            If String.IsNullOrWhiteSpace(line) OrElse Not line.StartsWith("!!", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim parts() As String = SplitVdmLine(line)
            If parts.Length >= 3 AndAlso String.Equals(parts(1), "VDMNotes", StringComparison.OrdinalIgnoreCase) Then
                Return NormalizeVdmInlineText(parts(2))
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Loads the RTF into a RichTextBox and reads back its Text to drop the formatting. If loading
    ''' fails, the raw RTF text itself is cleaned and returned instead.
    ''' </summary>
    Private Shared Function ConvertRtfToPlainText(rtfContent As String) As String
        If String.IsNullOrWhiteSpace(rtfContent) Then
            Return ""
        End If

        Try
            Using rtb As New RichTextBox()
                rtb.Rtf = rtfContent
                Return NormalizeExtractedText(rtb.Text)
            End Using
        Catch
            Return NormalizeExtractedText(rtfContent)
        End Try
    End Function

    ''' <summary>
    ''' Normalises line endings, trims trailing whitespace on each line and drops blank lines at the
    ''' start and end; blank lines in the middle are kept.
    ''' </summary>
    Private Shared Function NormalizeExtractedText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Dim sourceLines() As String = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
        Dim cleanedLines As List(Of String) = sourceLines.Select(Function(line) line.TrimEnd()).ToList()

        While cleanedLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(cleanedLines(0))
            cleanedLines.RemoveAt(0)
        End While

        While cleanedLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(cleanedLines(cleanedLines.Count - 1))
            cleanedLines.RemoveAt(cleanedLines.Count - 1)
        End While

        Return String.Join(Environment.NewLine, cleanedLines).Trim()
    End Function

    ''' <summary>
    ''' Returns the lines between '!!start!!' and '!!end!!' marker lines, compared after trimming
    ''' and ignoring case. Only the first start marker counts, and without an end marker the section
    ''' runs to the end of the file. Inner lines keep their own whitespace and only the joined
    ''' result is trimmed; a missing start or a start on the last line gives an empty string.
    ''' </summary>
    Private Shared Function ExtractVdmSection(lines As IList(Of String), startMarker As String, endMarker As String) As String
        If lines Is Nothing OrElse lines.Count = 0 Then
            Return ""
        End If

        Dim startIndex As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            If String.Equals(lines(i).Trim(), $"!!{startMarker}!!", StringComparison.OrdinalIgnoreCase) Then
                startIndex = i + 1
                Exit For
            End If
        Next

        If startIndex < 0 OrElse startIndex >= lines.Count Then
            Return ""
        End If

        Dim sectionLines As New List(Of String)
        For i As Integer = startIndex To lines.Count - 1
            If String.Equals(lines(i).Trim(), $"!!{endMarker}!!", StringComparison.OrdinalIgnoreCase) Then
                Exit For
            End If

            sectionLines.Add(lines(i))
        Next

        Return String.Join(Environment.NewLine, sectionLines).Trim()
    End Function

    ''' <summary>
    ''' Out-of-range or negative indexes give an empty string so callers can read optional fields
    ''' without checking the length first.
    ''' </summary>
    Private Shared Function GetVdmPart(parts() As String, index As Integer) As String
        If parts Is Nothing OrElse index < 0 OrElse index >= parts.Length Then
            Return ""
        End If

        Return parts(index)
    End Function

    ''' <summary>
    ''' A null line splits to one empty element, and a line starting with '!!' always has an empty
    ''' element 0.
    ''' </summary>
    Private Shared Function SplitVdmLine(line As String) As String()
        Return (If(line, "")).Split(New String() {"!!"}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' '&lt;br/&gt;' encodes line breaks inside single-line records; it becomes Environment.NewLine
    ''' and the result is trimmed. String.Replace is ordinal, so only this exact lower-case form is
    ''' replaced.
    ''' </summary>
    Private Shared Function NormalizeVdmInlineText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Return value.Replace("<br/>", Environment.NewLine).Trim()
    End Function

    ''' <summary>
    ''' Flattens the advanced filter onto one line before BuildGeneratedQuery wraps it in
    ''' parentheses.
    ''' </summary>
    Private Shared Function NormalizeFilterText(value As String) As String
        Return NormalizeVdmInlineText(value).Replace(Environment.NewLine, " ").Trim()
    End Function

    ''' <summary>
    ''' Collapses every whitespace run, newlines included, to one space, e.g. 'SELECT *' and '  FROM
    ''' T' on two lines become 'SELECT * FROM T'.
    ''' </summary>
    Private Shared Function NormalizeQueryForSystemCard(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Return Regex.Replace(value, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Turns a possibly dotted table name into a regex that allows spaces around the dots, each
    ''' part escaped, e.g. 'dbo.Orders' becomes dbo\s*\.\s*Orders. Blank input gives an empty
    ''' pattern, which the caller skips.
    ''' </summary>
    Private Shared Function BuildSqlIdentifierReferencePattern(identifier As String) As String
        Dim cleanIdentifier As String = (If(identifier, "")).Trim()
        If String.IsNullOrWhiteSpace(cleanIdentifier) Then
            Return ""
        End If

        Dim parts As List(Of String) = Regex.Split(cleanIdentifier, "\s*\.\s*").
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            Select(Function(part) Regex.Escape(part.Trim())).
            ToList()

        If parts.Count = 0 Then
            Return ""
        End If

        Return String.Join("\s*\.\s*", parts)
    End Function

    ''' <summary>
    ''' Only the text True, in any case and with surrounding whitespace, is true; '1', 'yes' and
    ''' blanks are False.
    ''' </summary>
    Private Shared Function ParseBooleanVdmValue(value As String) As Boolean
        Return String.Equals((If(value, "")).Trim(), "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Non-numeric or blank text gives 0.
    ''' </summary>
    Private Shared Function ParseIntegerVdmValue(value As String) As Integer
        Dim result As Integer
        If Integer.TryParse((If(value, "")).Trim(), result) Then
            Return result
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Keeps parameter text untrimmed and uses CRLF, unlike NormalizeVdmInlineText; null gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function NormalizeParameterText(value As String) As String
        Return (If(value, "")).Replace("<br/>", vbCrLf)
    End Function

    ''' <summary>
    ''' Unlike ParseBooleanVdmValue this can fall back to True for missing or unrecognised text,
    ''' which is how the filter Enabled cell defaults to on.
    ''' </summary>
    Private Shared Function ParseBooleanOrDefault(value As String, defaultValue As Boolean) As Boolean
        Dim result As Boolean
        If Boolean.TryParse((If(value, "")).Trim(), result) Then
            Return result
        End If

        Return defaultValue
    End Function

    ''' <summary>
    ''' Missing cells read as an empty string so short filter rows do not throw.
    ''' </summary>
    Private Shared Function GetCell(cells As IList(Of String), index As Integer) As String
        If cells Is Nothing OrElse index < 0 OrElse index >= cells.Count Then
            Return ""
        End If

        Return cells(index)
    End Function

    ''' <summary>
    ''' Matches a link's table text against either the table name or the alias, ignoring case; when
    ''' several tables match, the first in file order wins.
    ''' </summary>
    Private Shared Function ReturnTableByAlias(parsedView As ParsedVdmView, tableName As String) As VDMTable
        Return parsedView.ReportTables.FirstOrDefault(Function(table) _
                String.Equals(table.TableName, tableName, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(table.TableAlias, tableName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A blank selected connection accepts every item, and an item with a blank saved connection
    ''' matches any selection, so records without a connection field are always included.
    ''' </summary>
    Private Shared Function MatchesConnection(savedConnection As String, selectedConnection As String) As Boolean
        If String.IsNullOrWhiteSpace(selectedConnection) Then
            Return True
        End If

        Return String.IsNullOrWhiteSpace(savedConnection) OrElse
               String.Equals(savedConnection.Trim(), selectedConnection.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Key used in includedTables and for table aliases: the trimmed alias, else the trimmed name,
    ''' else an empty string.
    ''' </summary>
    Private Shared Function GetTableAliasOrName(table As VDMTable) As String
        If table Is Nothing Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(table.TableAlias) Then
            Return table.TableAlias.Trim()
        End If

        Return If(table.TableName, "").Trim()
    End Function

    ''' <summary>
    ''' An override value, when set, is returned without looking up any connection. Otherwise the
    ''' type text comes from the registered connection; an empty string for a blank or unknown name,
    ''' which BuildTableReference handles like any type other than Oracle and Rocket U2.
    ''' </summary>
    Private Shared Function GetConnectionType(connectionName As String) As String
        If t_ConnectionTypeOverride IsNot Nothing Then Return t_ConnectionTypeOverride
        If String.IsNullOrWhiteSpace(connectionName) Then
            Return ""
        End If

        Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
        If connection Is Nothing OrElse connection.DConnection Is Nothing Then
            Return ""
        End If

        Return CStr(connection.DConnection.ReturnType())
    End Function

    ''' <summary>
    ''' Working model shared by the file and in-memory paths; BuildGeneratedQuery reads only this.
    ''' UseAliasInQuery starts True so files without a UseTableAlias record still use aliases, and
    ''' FieldDataTypes keys ignore case so 'orders.id' and 'Orders.Id' are one entry.
    ''' </summary>
    Private NotInheritable Class ParsedVdmView

        Public Property ViewName As String = ""
        Public Property UseAdvancedQuery As Boolean
        Public Property AdvancedDetails As String = ""
        Public Property SelectDistinct As Boolean
        Public Property UseAliasInQuery As Boolean = True
        Public Property AutoDetectAceDataTypes As Boolean
        Public Property AdvancedFilteringOption As Boolean
        Public Property AdvancedFiltering As String = ""
        Public Property FilterInfoXml As String = ""
        Public Property SortingInfoXml As String = ""
        Public ReadOnly Property ReportFields As New List(Of ReportField)
        Public ReadOnly Property MdsLinkedFields As New List(Of ReportField)
        Public ReadOnly Property ReportTables As New List(Of VDMTable)
        Public ReadOnly Property SourceTables As New List(Of VDMTable)
        Public ReadOnly Property FieldDataTypes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Parameters As New List(Of ViewParameter)
        Public ReadOnly Property VariableFilters As New List(Of VDMVariableFilter)

    End Class

    ''' <summary>
    ''' One filter row or group; Operand and Enabled start as AND and True, matching
    ''' ParseFilterNode's fallbacks, and Children is non-empty only for groups.
    ''' </summary>
    Private NotInheritable Class ParsedFilterNode
        Public Property Id As Integer
        Public Property FieldName As String = ""
        Public Property [Operator] As String = ""
        Public Property RawValue As String = ""
        Public Property Operand As String = "AND"
        Public Property Enabled As Boolean = True
        Public Property DataTypeIndex As Integer
        Public ReadOnly Property Children As New List(Of ParsedFilterNode)
    End Class

End Class
