' Turns a Crystal import result and the report built from it into the view's stored form.
' ApplyCrystalImportResult clears the current ViewInfo and rebuilds its parameters, advanced query
' SQL and FinishedReportDatatable mode ("Multi" or "Details"). The normalize routines then read
' that mode to rewrite data members and bracketed expression tokens in the live report.
' SaveFinishedReportLayoutToView serializes the report and strips data-source details from its
' layout XML before storing it. Option Compare Text makes the plain string comparisons here
' case-insensitive, including "<>" and Select Case.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.Expressions

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Report Data Load"

    ''' <summary>
    ''' Name of the root child element that holds report parameters in saved layout XML; only
    ''' entries whose Name starts with "ViewParameter_" are kept there.
    ''' </summary>
    Private Const AdvancedQueryParametersRootText As String = "Parameters"

    ''' <summary>
    ''' Converts a view parameter's text to the CLR type chosen by GetVdmReportParameterType. A null
    ''' parameter gives "" whatever the type. Blank text gives 0D, 0, Date.MinValue or "". Text that
    ''' fails to parse gives those same defaults. Text for any other type comes back as the cleaned
    ''' string. Example: Value "'42'" with Integer has its quotes trimmed, parses to 42. "abc" with
    ''' Integer returns 0.
    ''' </summary>
    Private Function GetVdmReportParameterValue(ByVal parameter As ViewParameter, ByVal parameterType As Type) As Object
        If parameter Is Nothing Then Return ""

        Dim rawValue As String = If(parameter.Value, "")
        ' Removes every occurrence of the identifier text, not only a prefix. A Nothing identifier
        ' equals "" in VB string comparison, so it is skipped.
        If parameter.ObjectIdentifier <> "" Then rawValue = rawValue.Replace(parameter.ObjectIdentifier, "")
        ' Trims whitespace first, then only the outer single quotes. Spaces inside the quotes
        ' stay, but NumberStyles.Any tolerates them when parsing.
        rawValue = rawValue.Trim().Trim("'"c)

        If String.IsNullOrWhiteSpace(rawValue) Then
            If parameterType Is GetType(Decimal) Then
                Return 0D
            ElseIf parameterType Is GetType(Integer) Then
                Return 0
            ElseIf parameterType Is GetType(Date) Then
                Return Date.MinValue
            End If

            Return ""
        End If

        ' Any exception from conversion is swallowed, and the cleaned string is returned instead
        ' of a typed value.
        Try
            If parameterType Is GetType(Decimal) Then
                Dim decValue As Decimal
                ' The invariant culture is tried only when the current culture rejects the text. A
                ' string the current culture accepts under different separator rules keeps that
                ' reading.
                If Decimal.TryParse(rawValue, NumberStyles.Any, CultureInfo.CurrentCulture, decValue) OrElse
                   Decimal.TryParse(rawValue, NumberStyles.Any, CultureInfo.InvariantCulture, decValue) Then
                    Return decValue
                End If

                Return 0D
            ElseIf parameterType Is GetType(Integer) Then
                Dim intValue As Integer
                If Integer.TryParse(rawValue, NumberStyles.Any, CultureInfo.CurrentCulture, intValue) OrElse
                   Integer.TryParse(rawValue, NumberStyles.Any, CultureInfo.InvariantCulture, intValue) Then
                    Return intValue
                End If

                Return 0
            ElseIf parameterType Is GetType(Date) Then
                Dim dateValue As Date
                If Date.TryParse(rawValue, CultureInfo.CurrentCulture, DateTimeStyles.None, dateValue) OrElse
                   Date.TryParse(rawValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) Then
                    Return dateValue
                End If

                Return Date.MinValue
            End If
        Catch
        End Try

        Return rawValue
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, "date" or "DECIMAL" also match. A Nothing DataType becomes
    ''' "" through concatenation and falls to String, like any unknown name.
    ''' </summary>
    Private Function GetVdmReportParameterType(ByVal parameter As ViewParameter) As System.Type
        If parameter Is Nothing Then Return GetType(String)

        Select Case (parameter.DataType & "").Trim()
            Case "Date", "DateTime"
                Return GetType(Date)
            Case "Decimal"
                Return GetType(Decimal)
            Case "Integer"
                Return GetType(Integer)
            Case Else
                Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' All rewriting uses one target data member, taken from FinishedReportDatatable or "Details".
    ''' The order is the report's own DataMember, then calculated fields, formatting rule conditions
    ''' and finally every band through the recursive control walk.
    ''' </summary>
    Private Sub NormalizeImportedCrystalReportBindings(ByVal report As XtraReport, ByVal currentReport As ViewInfo)
        Dim targetDataMember As String = GetCrystalFinishedReportDataMember(currentReport)
        report.DataMember = NormalizeCrystalImportedDataMember(report.DataMember, targetDataMember)
        For Each calculatedField As CalculatedField In report.CalculatedFields
            calculatedField.DataMember = NormalizeCrystalImportedDataMember(calculatedField.DataMember, targetDataMember)
            calculatedField.Expression = NormalizeCrystalImportedExpression(calculatedField.Expression, currentReport)
        Next
        For Each formattingRule As FormattingRule In report.FormattingRuleSheet
            formattingRule.Condition = NormalizeCrystalImportedExpression(formattingRule.Condition, currentReport)
        Next

        For Each band As Band In report.Bands
            NormalizeImportedCrystalReportControlBindings(band, currentReport, targetDataMember)
        Next
    End Sub

    ''' <summary>
    ''' Recursively rewrites one control and everything below it. Expression bindings get token
    ''' rewriting. Chart data members, including each series' argument and value members, are
    ''' collapsed to the target. Child controls are walked, and a band's sub-bands are walked
    ''' through their own collection.
    ''' </summary>
    Private Sub NormalizeImportedCrystalReportControlBindings(ByVal control As XRControl, ByVal currentReport As ViewInfo, ByVal targetDataMember As String)
        For Each expressionBinding As ExpressionBinding In control.ExpressionBindings
            expressionBinding.Expression = NormalizeCrystalImportedExpression(expressionBinding.Expression, currentReport)
        Next

        If TypeOf control Is XRChart Then
            Dim chart As XRChart = DirectCast(control, XRChart)
            chart.DataMember = NormalizeCrystalImportedDataMember(chart.DataMember, targetDataMember)
            chart.SeriesDataMember = NormalizeCrystalImportedDataMember(chart.SeriesDataMember, targetDataMember)
            For Each series As DevExpress.XtraCharts.Series In chart.Series
                series.ArgumentDataMember = NormalizeCrystalImportedDataMember(series.ArgumentDataMember, targetDataMember)
                ' Value members are replaced by index because the collection's items are strings
                ' that are reassigned in place.
                For index As Integer = 0 To series.ValueDataMembers.Count - 1
                    series.ValueDataMembers(index) = NormalizeCrystalImportedDataMember(series.ValueDataMembers(index), targetDataMember)
                Next
            Next
        End If

        For Each childControl As XRControl In control.Controls
            NormalizeImportedCrystalReportControlBindings(childControl, currentReport, targetDataMember)
        Next

        Dim band As Band = TryCast(control, Band)
        If band IsNot Nothing Then
            For Each subBand As SubBand In band.SubBands
                NormalizeImportedCrystalReportControlBindings(subBand, currentReport, targetDataMember)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each bracketed token is handed to ReplaceCrystalReportMemberMatch. The pattern excludes
    ''' brackets inside, so for "[a[b]]" only "[b]" is matched. Null or blank expressions come back
    ''' unchanged.
    ''' </summary>
    Private Function NormalizeCrystalImportedExpression(ByVal expression As String, ByVal currentReport As ViewInfo) As String
        If String.IsNullOrWhiteSpace(expression) Then Return expression
        Return Regex.Replace(expression, "\[([^\[\]]+)\]", Function(match As Match) ReplaceCrystalReportMemberMatch(match, currentReport))
    End Function

    ''' <summary>
    ''' Returns Nothing, not the input, when the path does not start with "Parameters." or no view
    ''' parameter matches. Otherwise the result is "Parameters." followed by the name
    ''' BuildVdmReportParameterName gives the matched parameter.
    ''' </summary>
    Private Function NormalizeCrystalImportedParameterPath(ByVal fieldPath As String, ByVal currentReport As ViewInfo) As String
        If String.IsNullOrWhiteSpace(fieldPath) OrElse Not fieldPath.StartsWith("Parameters.", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        Dim parameter As ViewParameter = FindCrystalViewParameterForReportParameter(currentReport, fieldPath, "")
        If parameter Is Nothing Then Return Nothing

        Return "Parameters." & BuildVdmReportParameterName(parameter)
    End Function

    ''' <summary>
    ''' Blank members and Parameters./ReportItems. paths are kept. A bare "selectQuery" with
    ''' optional digits, in any case, becomes the target. A dotted path keeps only its last
    ''' non-empty segment. Examples: "SELECTQUERY2" gives the target, "selectQuery1.Orders" gives
    ''' "Orders", "a..b" gives "b", and "Orders" is kept.
    ''' </summary>
    Private Function NormalizeCrystalImportedDataMember(ByVal dataMember As String, ByVal targetDataMember As String) As String
        If String.IsNullOrWhiteSpace(dataMember) OrElse ShouldKeepCrystalImportedPath(dataMember) Then Return dataMember
        If Regex.IsMatch(dataMember.Trim(), "^selectQuery\d*$", RegexOptions.IgnoreCase) Then Return targetDataMember

        Dim parts() As String = dataMember.Split("."c)
        Dim meaningfulParts() As String = parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
        If meaningfulParts.Length <= 1 Then Return dataMember

        Return meaningfulParts(meaningfulParts.Length - 1)
    End Function

    ''' <summary>
    ''' Falls back to "Details" when there is no view or its finished table name is blank.
    ''' </summary>
    Private Function GetCrystalFinishedReportDataMember(ByVal currentReport As ViewInfo) As String
        If currentReport IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(currentReport.FinishedReportDatatable) Then Return currentReport.FinishedReportDatatable
        Return "Details"
    End Function

    ''' <summary>
    ''' Blank values count as "keep", so callers leave them untouched.
    ''' </summary>
    Private Function ShouldKeepCrystalImportedPath(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return True
        Return value.StartsWith("Parameters.", StringComparison.OrdinalIgnoreCase) OrElse
               value.StartsWith("ReportItems.", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Serializes the live layout to XML, decodes it as UTF-8, cleans it and hands it to
    ''' ReplaceCrystalFinishedReportLayout. In Multi mode the override "Details" is used for nested
    ''' data members. Otherwise Nothing lets the finished table name decide.
    ''' </summary>
    Private Sub SaveFinishedReportLayoutToView(ByVal report As XtraReport, ByVal currentReport As ViewInfo)
        Dim savedLayoutXml As String
        Using memoryStream As New MemoryStream()
            report.SaveLayoutToXml(memoryStream)
            savedLayoutXml = System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
        End Using

        Dim cleanTargetDataMember As String =
            If(String.Equals(currentReport?.FinishedReportDatatable, "Multi", StringComparison.OrdinalIgnoreCase), "Details", Nothing)

        savedLayoutXml = NormalizeCrystalFinishedReportLayoutXml(savedLayoutXml, currentReport, cleanTargetDataMember)
        ReplaceCrystalFinishedReportLayout(currentReport, savedLayoutXml)
    End Sub

    ''' <summary>
    ''' Cleans layout XML text. Text before the first "&lt;" is cut, and unparsable text is returned
    ''' exactly as given. Component and object storage are replaced, and attributes tied to data
    ''' sources and source URLs are stripped. Non-view parameters are pruned, and DataMember values
    ''' are rewritten. The optional overrides set the target data member and the report's Name and
    ''' DisplayName.
    ''' </summary>
    Private Function NormalizeCrystalFinishedReportLayoutXml(
        ByVal xmlText As String,
        ByVal currentReport As ViewInfo,
        Optional ByVal targetDataMemberOverride As String = Nothing,
        Optional ByVal reportNameOverride As String = Nothing) As String

        If String.IsNullOrWhiteSpace(xmlText) Then Return xmlText

        Dim originalXml As String = xmlText
        ' An index above zero means leading characters, such as a decoded byte-order mark, precede
        ' the first element and must go before parsing.
        Dim xmlPrefixIndex As Integer = xmlText.IndexOf("<"c)
        If xmlPrefixIndex > 0 Then
            xmlText = xmlText.Substring(xmlPrefixIndex)
        End If
        xmlText = xmlText.TrimStart(ChrW(65279), ChrW(0), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)

        Dim document As XDocument
        Try
            ' PreserveWhitespace keeps text content intact so the later unformatted output matches
            ' the input layout.
            document = XDocument.Parse(xmlText, LoadOptions.PreserveWhitespace)
        Catch
            Return originalXml
        End Try

        Dim root As XElement = document.Root
        If root Is Nothing Then Return xmlText

        If Not String.IsNullOrWhiteSpace(reportNameOverride) Then
            root.SetAttributeValue("Name", reportNameOverride)
            root.SetAttributeValue("DisplayName", reportNameOverride)
        End If

        ' ToList snapshots each sequence so removing nodes does not alter the collection being
        ' enumerated; the same pattern is used below.
        For Each componentStorage In root.Elements("ComponentStorage").ToList()
            componentStorage.Remove()
        Next

        ' An attribute is dropped by its name or by its value. For example, any attribute whose
        ' value contains "SqlDataSource" goes, whatever it is called, on the root or any
        ' descendant.
        For Each attribute In root.DescendantsAndSelf().Attributes().ToList()
            Dim attributeName As String = attribute.Name.LocalName
            Dim attributeValue As String = If(attribute.Value, "")
            If String.Equals(attributeName, "DataSource", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(attributeName, "DataSourceSerializable", StringComparison.OrdinalIgnoreCase) OrElse
               attributeValue.IndexOf("DevExpress.DataAccess.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               attributeValue.IndexOf("SqlDataSource", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               attributeValue.IndexOf("ConnectionName", StringComparison.OrdinalIgnoreCase) >= 0 Then
                attribute.Remove()
            End If
        Next

        ' A non-blank override wins. Otherwise the finished table name or "Details" is used.
        Dim targetDataMember As String =
            If(String.IsNullOrWhiteSpace(targetDataMemberOverride),
                GetCrystalFinishedReportDataMember(currentReport),
                targetDataMemberOverride)

        Dim advancedQueryParametersElement As XElement = root.Element(AdvancedQueryParametersRootText)
        If advancedQueryParametersElement IsNot Nothing Then
            For Each parameterElement In advancedQueryParametersElement.Elements().ToList()
                ' Entries without a Name attribute are treated as "" and removed.
                If Not If(parameterElement.Attribute("Name")?.Value, "").StartsWith("ViewParameter_", StringComparison.OrdinalIgnoreCase) Then
                    parameterElement.Remove()
                End If
            Next

            ' An emptied Parameters container is removed entirely rather than left empty.
            If Not advancedQueryParametersElement.Elements().Any() Then
                advancedQueryParametersElement.Remove()
            End If
        End If

        ' The root's own DataMember is removed only in Multi mode with no name override. Every
        ' other DataMember is normalized. Example: in Multi mode with the "Details" override, a
        ' child "selectQuery" becomes "Details" while the root attribute disappears.
        For Each attribute In root.DescendantsAndSelf().Attributes("DataMember").ToList()
            If attribute.Parent Is root AndAlso
               String.Equals(currentReport?.FinishedReportDatatable, "Multi", StringComparison.OrdinalIgnoreCase) AndAlso
               String.IsNullOrWhiteSpace(reportNameOverride) Then
                attribute.Remove()
                Continue For
            End If

            attribute.Value = NormalizeCrystalImportedDataMember(attribute.Value, targetDataMember)
        Next

        For Each attribute In root.DescendantsAndSelf().Attributes("ReportSourceUrl").ToList()
            attribute.Remove()
        Next

        ' Runs last so the fresh ObjectStorage element is added after all attribute filtering and
        ' replaces any existing one.
        ForceCrystalVdmObjectStorage(root)

        ' A missing declaration yields "" in the concatenation, so the output then starts with a
        ' bare newline. DisableFormatting keeps the preserved whitespace as it was.
        Return document.Declaration?.ToString() & Environment.NewLine &
               document.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' Removes any root ObjectStorage and adds a single item describing a null System.Data.DataSet
    ''' with Ref 0. The item's assembly name comes from SerializerVersion: "X.Y…" gives
    ''' "DevExpress.XtraReports.vX.Y". A missing version, a one-part version or a non-numeric part
    ''' keeps the built-in default name.
    ''' </summary>
    Private Sub ForceCrystalVdmObjectStorage(ByVal root As XElement)
        If root Is Nothing Then Return

        For Each objectStorage In root.Elements("ObjectStorage").ToList()
            objectStorage.Remove()
        Next

        Dim serializerVersion As String = If(root.Attribute("SerializerVersion")?.Value, "")
        Dim xtraReportsSerializationAssemblyName As String = "DevExpress.XtraReports.v25.2"
        Dim versionParts() As String = serializerVersion.Split("."c)
        Dim major As Integer
        Dim minor As Integer
        If versionParts.Length >= 2 AndAlso
           Integer.TryParse(versionParts(0), major) AndAlso
           Integer.TryParse(versionParts(1), minor) Then
            xtraReportsSerializationAssemblyName = "DevExpress.XtraReports.v" &
                major.ToString(CultureInfo.InvariantCulture) & "." &
                minor.ToString(CultureInfo.InvariantCulture)
        End If

        root.Add(New XElement("ObjectStorage",
            New XElement("Item1",
                New XAttribute("ObjectType", "DevExpress.XtraReports.Serialization.ObjectStorageInfo, " & xtraReportsSerializationAssemblyName),
                New XAttribute("Ref", "0"),
                New XAttribute("Content", "~Xtra#NULL"),
                New XAttribute("Type", "System.Data.DataSet"))))
    End Sub

    ''' <summary>
    ''' Order matters here. The view is cleared first, because the reset also empties Parameters,
    ''' before the advanced query and parameters are rebuilt. "Multi" is chosen only when the flag
    ''' is set and at least one subreport exists. Parameters from the main report and subreports are
    ''' added in that order, and a name already present is skipped, so the first occurrence wins.
    ''' </summary>
    Private Sub ApplyCrystalImportResult(ByVal importResult As CrystalImportResult, ByVal importSubreportsAsMulti As Boolean)
        If importResult Is Nothing Then Throw New ArgumentNullException(NameOf(importResult))

        Dim currentReport As ViewInfo = GlobalVars.RunInfo.ReturnView()
        ResetCrystalImportViewData(currentReport)
        ApplyCrystalAdvancedQueryIfNeeded(importResult, currentReport)

        If importSubreportsAsMulti AndAlso importResult?.SubReports IsNot Nothing AndAlso importResult.SubReports.Count > 0 Then
            currentReport.FinishedReportDatatable = "Multi"
        Else
            currentReport.FinishedReportDatatable = "Details"
        End If

        Dim importedParameters As List(Of CrystalParameterInfo) = GetCrystalImportParameters(importResult)
        If importedParameters IsNot Nothing Then
            For Each importedParameter In importedParameters
                Dim viewParameter As ViewParameter = BuildCrystalViewParameter(importedParameter)
                If Not CrystalImportParameterExists(currentReport, viewParameter.Name) Then
                    currentReport.Parameters.Add(viewParameter)
                End If
            Next
        End If

        ApplyCrystalImportedSubreports(importResult, currentReport, importSubreportsAsMulti)
    End Sub

    ''' <summary>
    ''' Gathers main-report parameters, then each non-null subreport's in turn. Duplicates are kept
    ''' here and are filtered by the caller.
    ''' </summary>
    Private Function GetCrystalImportParameters(ByVal importResult As CrystalImportResult) As List(Of CrystalParameterInfo)
        Dim parameters As New List(Of CrystalParameterInfo)()

        If importResult?.Parameters IsNot Nothing Then parameters.AddRange(importResult.Parameters)

        If importResult?.SubReports IsNot Nothing Then
            For Each subreport In importResult.SubReports
                If subreport?.Parameters IsNot Nothing Then parameters.AddRange(subreport.Parameters)
            Next
        End If

        Return parameters
    End Function

    ''' <summary>
    ''' Maps an imported parameter onto a ViewParameter with defaults: Type "Value", DataType
    ''' "String", and a description derived from the name. For example, "?Start_Date" becomes "Start
    ''' Date". Required is set only when neither AllowNull nor IsOptional is set.
    ''' </summary>
    Private Function BuildCrystalViewParameter(ByVal importedParameter As CrystalParameterInfo) As ViewParameter
        Dim parameter As New ViewParameter()

        parameter.Name = importedParameter.Name
        parameter.Type = If(String.IsNullOrWhiteSpace(importedParameter.Type), "Value", importedParameter.Type)
        parameter.DataType = If(String.IsNullOrWhiteSpace(importedParameter.DataType), "String", importedParameter.DataType)
        parameter.Description = If(String.IsNullOrWhiteSpace(importedParameter.Description), importedParameter.Name.Replace("?", "").Replace("_", " "), importedParameter.Description)
        parameter.Order = importedParameter.Order
        parameter.Required = Not importedParameter.AllowNull AndAlso Not importedParameter.IsOptional

        If String.Equals(parameter.Type, "Date Time Picker", StringComparison.OrdinalIgnoreCase) Then
            ' A picker is "Time" only for ParameterValueKind "TimeParameter"; every other kind
            ' gives "Date".
            parameter.DateTimePickerType = If(String.Equals(importedParameter.ParameterValueKind, "TimeParameter", StringComparison.OrdinalIgnoreCase), "Time", "Date")
        End If

        If String.Equals(parameter.Type, "IN", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(parameter.Type, "IN No Parenthesis", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(parameter.Type, "Combobox", StringComparison.OrdinalIgnoreCase) Then
            ' List-style types load the default values as choices, and the list is restricted only
            ' if at least one non-blank choice was added.
            AddCrystalParameterValues(parameter, importedParameter.DefaultValues)
            If parameter.ValueList.Count > 0 Then parameter.RestrictList = True
        End If

        ' The first non-blank current value is preferred, then the first non-blank default, and
        ' finally "" when neither exists.
        Dim currentValue As String = FirstCrystalParameterValue(importedParameter.CurrentValues)
        If Not String.IsNullOrWhiteSpace(currentValue) Then
            parameter.DefaultValue = currentValue
        Else
            parameter.DefaultValue = FirstCrystalParameterValue(importedParameter.DefaultValues)
        End If

        Return parameter
    End Function

    ''' <summary>
    ''' Appends to the existing ValueList without clearing it. Blank values are skipped, and a blank
    ''' description falls back to the value text.
    ''' </summary>
    Private Sub AddCrystalParameterValues(ByVal parameter As ViewParameter, ByVal values As List(Of CrystalParameterValueInfo))
        If parameter Is Nothing OrElse values Is Nothing Then Return

        For Each parameterValue In values
            If String.IsNullOrWhiteSpace(parameterValue?.Value) Then Continue For
            parameter.ValueList.Add(New ParameterValue With {
                .Value = parameterValue.Value,
                .Description = If(String.IsNullOrWhiteSpace(parameterValue.Description), parameterValue.Value, parameterValue.Description)
            })
        Next
    End Sub

    ''' <summary>
    ''' Returns "" for a null list or one with no non-blank value; null entries are skipped.
    ''' </summary>
    Private Function FirstCrystalParameterValue(ByVal values As List(Of CrystalParameterValueInfo)) As String
        If values Is Nothing Then Return ""

        Dim firstValue As CrystalParameterValueInfo = values.FirstOrDefault(Function(candidate) Not String.IsNullOrWhiteSpace(candidate?.Value))
        If firstValue Is Nothing Then Return ""
        Return firstValue.Value
    End Function

    ''' <summary>
    ''' Empties the view's tables, fields, parameters, subreports and links, and turns off advanced
    ''' filtering. It also clears the matching UI controls. A null view leaves the UI untouched as
    ''' well.
    ''' </summary>
    Private Sub ResetCrystalImportViewData(ByVal currentReport As ViewInfo)
        If currentReport Is Nothing Then Return

        currentReport.ReportTables.Clear()
        currentReport.VDMSourceTables.Clear()
        currentReport.ReportFields.Clear()
        currentReport.Parameters.Clear()
        currentReport.SubReports.Clear()
        currentReport.SubReportLinks.Clear()
        currentReport.AdvancedFiltering = ""
        currentReport.AdvancedFilteringOption = False
        lstReportFields.Items.Clear()
        txtFilterStatement.Text = ""
        chkAdvFiltering.Checked = False
        ClearLinkingTableControls()
    End Sub

    ''' <summary>
    ''' Acts only when the main report or a subreport has SQL usable as an advanced query. The built
    ''' text is stored on the view and pushed into the editor, and advanced-query mode is switched
    ''' on in both the view and the UI.
    ''' </summary>
    Private Sub ApplyCrystalAdvancedQueryIfNeeded(ByVal importResult As CrystalImportResult, ByVal currentReport As ViewInfo)
        If currentReport Is Nothing OrElse Not HasCrystalAdvancedQuerySql(importResult) Then Return

        Dim advancedQueryText As String = BuildCrystalAdvancedQueryText(importResult, currentReport)
        currentReport.AdvancedDetails = advancedQueryText
        ApplyBridgitSqlToAdvancedQueryEditor(advancedQueryText)
        If chkUseAdvancedQuery IsNot Nothing Then chkUseAdvancedQuery.Checked = True
        currentReport.UseAdvancedQuery = True
        SearchType = "Advanced"
        txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
    End Sub

    Private Function HasCrystalAdvancedQuerySql(ByVal importResult As CrystalImportResult) As Boolean
        If ShouldUseCrystalSqlAsAdvancedQuery(importResult) Then Return True
        Return importResult?.SubReports IsNot Nothing AndAlso importResult.SubReports.Any(Function(subreport) ShouldUseCrystalSqlAsAdvancedQuery(subreport))
    End Function

    ''' <summary>
    ''' The main segment is named "Details" only when at least one subreport contributes a segment;
    ''' otherwise it is unnamed. Each qualifying subreport is built with the parent passed for
    ''' filter handling. Blank segments are dropped. Example: a main report plus two qualifying
    ''' subreports gives three segments joined by two splitter lines.
    ''' </summary>
    Private Function BuildCrystalAdvancedQueryText(ByVal importResult As CrystalImportResult, ByVal currentReport As ViewInfo) As String
        Dim segments As New List(Of String)
        Dim hasSubreportSegments As Boolean =
            importResult?.SubReports IsNot Nothing AndAlso
            importResult.SubReports.Any(Function(subreport) ShouldUseCrystalSqlAsAdvancedQuery(subreport))
        Dim mainSegment As String = BuildCrystalAdvancedQuerySegment(importResult, If(hasSubreportSegments, "Details", ""))
        If Not String.IsNullOrWhiteSpace(mainSegment) Then segments.Add(mainSegment)
        If importResult?.SubReports IsNot Nothing Then
            For Each subreport In importResult.SubReports
                If ShouldUseCrystalSqlAsAdvancedQuery(subreport) Then
                    Dim subreportSegment As String = BuildCrystalAdvancedQuerySegment(subreport, GetCrystalSubreportQueryTableName(subreport), importResult)
                    If Not String.IsNullOrWhiteSpace(subreportSegment) Then segments.Add(subreportSegment)
                End If
            Next
        End If

        Return String.Join(Environment.NewLine & currentReport.MultiQuerySplitter & Environment.NewLine, segments)
    End Function

    ''' <summary>
    ''' Steps run in this order: placeholder conversion, filter append, view-definition enrichment,
    ''' then an optional name line. A blank SQL string gives "". The name line uses the global
    ''' view's name splitter, trailing whitespace is trimmed first, and a blank table name adds no
    ''' line.
    ''' </summary>
    Private Function BuildCrystalAdvancedQuerySegment(ByVal importResult As CrystalImportResult, ByVal tableName As String, Optional ByVal parentImportResult As CrystalImportResult = Nothing) As String
        If importResult Is Nothing OrElse String.IsNullOrWhiteSpace(importResult.SqlQueryString) Then Return ""

        Dim sql As String = NormalizeCrystalAdvancedQuerySql(importResult.SqlQueryString.Trim())
        sql = AppendCrystalFilterToAdvancedQuery(sql, importResult, parentImportResult)
        sql = EnrichCrystalAdvancedQueryWithSelectedConnectionViewDefinitions(sql, importResult)
        If Not String.IsNullOrWhiteSpace(tableName) Then
            sql = sql.TrimEnd()
            sql &= Environment.NewLine & GlobalVars.RunInfo.View.MultiQueryNameSplitter & tableName
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Converts Crystal "{?Name}" placeholders to "?Name?", trimming the name and replacing inner
    ''' spaces with underscores. For example, "{?Start Date}" becomes "?Start_Date?". A name that is
    ''' blank after trimming, as in "{? }", is left as written.
    ''' </summary>
    Private Function NormalizeCrystalAdvancedQuerySql(ByVal sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return sql

        Return Regex.Replace(
            sql,
            "\{\?(?<parameter>[^}]+)\}",
            Function(match)
                Dim parameterName As String = match.Groups("parameter").Value.Trim().Replace(" "c, "_"c)
                If String.IsNullOrWhiteSpace(parameterName) Then Return match.Value
                Return "?" & parameterName & "?"
            End Function,
            RegexOptions.IgnoreCase)
    End Function

#End Region

End Class
