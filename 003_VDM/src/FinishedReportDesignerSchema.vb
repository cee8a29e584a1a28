' Builds a strict JSON schema, by reflection over the assistant contract type, that constrains a
' chat model's structured reply, and wraps it as a chat response format. CreateFormat starts
' Describe at the root contract. Describe maps primitives and List(Of T) directly and recurses
' through the public properties of contract classes. It then overrides selected properties with
' fixed string choices or a pattern built by StringChoices. Every non-ignored property is marked
' required and extra properties are forbidden, so the model must return exactly the contract's
' shape.
Option Compare Text

Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports Microsoft.Extensions.AI

''' <summary>
''' JSON schema builder for the structured Native Finished Report Designer result.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerSchema

    ''' <summary>
    ''' Creates the chat response format for the structured report design result.
    ''' </summary>
    Friend Shared Function CreateFormat() As ChatResponseFormat
        ' Recursion starts at depth 0, and each nested property or list item adds one level.
        Dim schema As JsonObject = Describe(GetType(FinishedReportDesignerAssistantContract), 0)
        Return ChatResponseFormat.ForJsonSchema(
        JsonSerializer.SerializeToElement(schema, CType(Nothing, JsonSerializerOptions)),
        "finished_report_designer_response",
        "Structured native Finished Report design result")
    End Function

    Private Shared Function Describe(ByVal contractType As Type, ByVal depth As Integer) As JsonObject
        ' The limit is a guard against self-referencing contract types: any schema nested deeper
        ' than 12 levels throws instead of recursing without end.
        If depth > 12 Then
            Throw New InvalidOperationException("The Finished Reports contract schema is unexpectedly recursive.")
        End If
        ' Only these exact primitive types are mapped. A Nullable(Of Integer), for example,
        ' matches none of them, fails the name check below and is rejected.
        If contractType Is GetType(String) Then
            Return New JsonObject() From {{"type", "string"}}
        End If
        If contractType Is GetType(Boolean) Then
            Return New JsonObject() From {{"type", "boolean"}}
        End If
        If contractType Is GetType(Integer) OrElse contractType Is GetType(Long) Then
            Return New JsonObject() From {{"type", "integer"}}
        End If
        If contractType Is GetType(Single) OrElse contractType Is GetType(Double) OrElse contractType Is GetType(Decimal) Then
            Return New JsonObject() From {{"type", "number"}}
        End If
        ' Only List(Of T) becomes an array. Arrays and other collection types fall through to the
        ' name check.
        If contractType.IsGenericType AndAlso contractType.GetGenericTypeDefinition() Is GetType(List(Of )) Then
            Return New JsonObject() From {
            {"type", "array"},
            {"items", Describe(contractType.GetGenericArguments()(0), depth + 1)}
        }
        End If
        ' The comparison is ordinal, so it stays case-sensitive despite Option Compare Text. Any
        ' class outside the contract's naming prefix is refused.
        If Not contractType.Name.StartsWith("FinishedReportDesigner", StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Unsupported Finished Reports contract schema type.")
        End If
        Dim properties As New JsonObject()
        Dim required As New JsonArray()
        ' The reflection order of the properties sets the order of both the properties object and
        ' the required list.
        For Each prop As PropertyInfo In contractType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            ' Ignored properties are left out of both properties and required, so the model never
            ' sees them.
            If prop.GetCustomAttribute(Of JsonIgnoreAttribute)() IsNot Nothing Then
                Continue For
            End If
            ' The default schema is always built first, even when a branch below replaces it.
            ' Every property type must therefore be supported, or Describe throws.
            properties(prop.Name) = Describe(prop.PropertyType, depth + 1)
            ' Under Option Compare Text, these name equality tests are case-insensitive.
            If contractType Is GetType(FinishedReportDesignerOperation) AndAlso prop.Name = "operation" Then
                properties(prop.Name) = StringChoices(New String() {"set_report_scripts", "restore_subreport", "set_properties",
                                          "set_export_options", "add_band", "add_control", "add_table",
                                          "set_expression", "set_grouping", "set_sorting", "set_summary",
                                          "add_calculated_field", "add_style", "add_formatting_rule",
                                          "set_chart_series", "set_chart_presentation", "set_image",
                                          "move_control", "remove"})
            ElseIf contractType Is GetType(FinishedReportDesignerProperty) AndAlso prop.Name = "name" Then
                ' Sorting ordinally keeps the enum order stable whatever order the set yields its
                ' names in.
                properties(prop.Name) = StringChoices(FinishedReportDesignerNativeBuilder.AllowedProperties.OrderBy(
                Function(name) name, StringComparer.Ordinal))
            ElseIf contractType Is GetType(FinishedReportDesignerOperation) AndAlso prop.Name = "chartProperties" Then
                ' Depth plus two counts the array level and its item level, matching what a
                ' List(Of property) would reach through the normal path.
                Dim itemSchema As JsonObject = Describe(GetType(FinishedReportDesignerProperty), depth + 2)
                ' Only the item's name schema is narrowed to chart presentation names. Its other
                ' fields keep the generic property schema.
                CType(itemSchema("properties"), JsonObject)("name") =
                StringChoices(FinishedReportDesignerNativeBuilder.ChartPresentationProperties.OrderBy(
                Function(name) name, StringComparer.Ordinal))
                properties(prop.Name) = New JsonObject() From {
                {"type", "array"},
                {"items", itemSchema}
            }
            ElseIf contractType Is GetType(FinishedReportDesignerOperation) AndAlso prop.Name = "exportProperties" Then
                ' Uses the same array-of-properties shape as chartProperties, but limits names to
                ' the allowed export options.
                Dim itemSchema As JsonObject = Describe(GetType(FinishedReportDesignerProperty), depth + 2)
                CType(itemSchema("properties"), JsonObject)("name") =
                StringChoices(FinishedReportDesignerExportReview.AllowedOptions.OrderBy(
                Function(name) name, StringComparer.Ordinal))
                properties(prop.Name) = New JsonObject() From {
                {"type", "array"},
                {"items", itemSchema}
            }
            ElseIf contractType Is GetType(FinishedReportDesignerSeriesPresentation) AndAlso prop.Name = "properties" Then
                ' Series presentation properties are limited to the allowed series property names.
                Dim itemSchema As JsonObject = Describe(GetType(FinishedReportDesignerProperty), depth + 2)
                CType(itemSchema("properties"), JsonObject)("name") =
                StringChoices(FinishedReportDesignerChartPresentation.AllowedSeriesProperties.OrderBy(
                Function(name) name, StringComparer.Ordinal))
                properties(prop.Name) = New JsonObject() From {
                {"type", "array"},
                {"items", itemSchema}
            }
            ElseIf contractType Is GetType(FinishedReportDesignerOperation) AndAlso prop.Name = "chartRendering" Then
                properties(prop.Name) = StringChoices(New String() {"native", "scripted_points"})
            ElseIf contractType Is GetType(FinishedReportDesignerAssistantContract) AndAlso prop.Name = "responseKind" Then
                properties(prop.Name) = StringChoices(New String() {
                "answer", "clarify", "context", "documentation", "verify", "plan", "create", "apply", "undo_last"})
            ElseIf contractType Is GetType(FinishedReportDesignerBrief) AndAlso prop.Name = "exportTargets" Then
                properties(prop.Name) = New JsonObject() From {
                {"type", "array"},
                {"items", StringChoices(New String() {"pdf", "xlsx"})}
            }
            ElseIf contractType Is GetType(FinishedReportDesignerBrief) AndAlso prop.Name = "runtimeTargets" Then
                properties(prop.Name) = New JsonObject() From {
                {"type", "array"},
                {"items", StringChoices(New String() {"vdm", "quanevo"})}
            }
            ElseIf contractType Is GetType(FinishedReportDesignerChartSeries) AndAlso prop.Name = "pointSortOrder" Then
                ' The leading empty string lets the model choose no sort order. The enum member
                ' names follow it.
                properties(prop.Name) = StringChoices(
                New String() {""}.Concat(System.Enum.GetNames(GetType(DevExpress.XtraCharts.SortingMode))))
            ElseIf contractType Is GetType(FinishedReportDesignerChartSeries) AndAlso prop.Name = "pointSortKey" Then
                properties(prop.Name) = StringChoices(
                New String() {""}.Concat(System.Enum.GetNames(GetType(DevExpress.XtraCharts.SeriesPointKey))))
            ElseIf contractType Is GetType(FinishedReportDesignerIndicator) AndAlso prop.Name = "nativeType" Then
                properties(prop.Name) = StringChoices(New String() {
                "SimpleMovingAverage", "ExponentialMovingAverage", "WeightedMovingAverage", "TriangularMovingAverage"})
            ElseIf contractType Is GetType(FinishedReportDesignerChartSeries) AndAlso prop.Name = "viewType" Then
                ' No empty choice is offered here, so viewType must always name a ViewType member.
                properties(prop.Name) = StringChoices(System.Enum.GetNames(GetType(DevExpress.XtraCharts.ViewType)))
            ElseIf contractType Is GetType(FinishedReportDesignerChartSeries) AndAlso prop.Name = "summaryFunction" Then
                ' The pattern accepts an empty string, COUNT(), or one of SUM, AVERAGE, MIN or MAX
                ' around a single bracketed field. "SUM([Amount])" matches, while "SUM(Amount)"
                ' and "COUNT([Id])" do not.
                properties(prop.Name) = New JsonObject() From {
                {"type", "string"},
                {"pattern", "^(?:|COUNT\(\)|(SUM|AVERAGE|MIN|MAX)\(\[[^\]]+\]\))$"}
            }
            End If
            ' Every property is required, including overridden ones, so optional values must be
            ' sent as empty strings or empty arrays rather than omitted.
            required.Add(JsonValue.Create(prop.Name))
        Next
        ' Setting additionalProperties to False makes the object closed, so any key the contract
        ' does not declare is invalid.
        Return New JsonObject() From {
        {"type", "object"},
        {"properties", properties},
        {"required", required},
        {"additionalProperties", False}
    }
    End Function

    ''' <summary>
    ''' Keeps the input order and does not remove duplicates. Callers sort or list the values
    ''' themselves.
    ''' </summary>
    Private Shared Function StringChoices(ByVal values As IEnumerable(Of String)) As JsonObject
        Dim enums As New JsonArray()
        For Each value As String In values
            enums.Add(JsonValue.Create(value))
        Next
        Return New JsonObject() From {
        {"type", "string"},
        {"enum", enums}
    }
    End Function

End Class
