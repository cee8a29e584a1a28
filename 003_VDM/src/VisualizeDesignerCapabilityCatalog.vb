' Builds, once per instance, a classified record of every public instance property, method and
' event declared by documented Dashboard design-surface types, and uses it to gate and describe
' what the Visualize mutation pipeline may change. The constructor reflects over the loaded
' Dashboard assemblies and their XML documentation, classifies each member, and then overlays
' hand-reviewed typed-adapter mappings. It hashes the result into a fingerprint and compares
' version, member count and fingerprint with the baseline constants. That comparison gates the
' navigation index and capability cards, which throw on mismatch, and property-path checks, which
' return False. The coverage report, manifest JSON, mutation schema, selection defaults and
' string-to-value conversion do not check the baseline. Option Compare Text makes every `=`, `<>`
' and Select Case string comparison in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes

''' <summary>
''' Builds exact local capability cards and a complete version-bound coverage manifest from the reviewed
''' DevExpress Dashboard API baseline.
''' </summary>
Public NotInheritable Class VisualizeDesignerCapabilityCatalog
    Implements IVisualizeCapabilityCatalog

    ''' <summary>
    ''' The three baseline values must all match what the constructor computes. Any change in
    ''' discovered members, classification strings or reason text changes the fingerprint and clears
    ''' BaselineCompatible.
    ''' </summary>
    Public Const BaselineProductVersion As String = "25.2.3.0"
    Public Const BaselineMemberCount As Integer = 2668
    Public Const BaselineClassificationFingerprint As String = "1442641ab1136689c4b2db5439c12074db91f37172e7c472a77b85a339b47059"
    ''' <summary>
    ''' Classification values stored on each member. They feed the fingerprint, so renaming one
    ''' changes the fingerprint. They are compared with `=`/`&lt;&gt;`, which ignore case under
    ''' Option Compare Text.
    ''' </summary>
    Public Const TypedAdapterSupported As String = "typed_adapter_supported"
    Public Const GenericDeclarativeSupported As String = "generic_declarative_supported"
    Public Const NativeDesignerCommandSupported As String = "native_designer_command_supported"
    Public Const DedicatedAdapterRequired As String = "dedicated_adapter_required"
    Public Const ReadOnlyDiagnostic As String = "read_only_diagnostic"
    Public Const Excluded As String = "excluded"

    ''' <summary>
    ''' Catalog construction reflects over whole assemblies and parses documentation files, so a
    ''' single shared instance is created on first access to Default. The default Lazy(Of T) mode
    ''' runs the factory once even under concurrent first access.
    ''' </summary>
    Private Shared ReadOnly LazyDefault As New Lazy(Of VisualizeDesignerCapabilityCatalog)(Function() New VisualizeDesignerCapabilityCatalog())
    ''' <summary>
    ''' Matched as case-insensitive substrings anywhere in a property name. For example,
    ''' `DataSourceName` contains `DataSource` and `ScriptText` contains `Script`, so both are
    ''' excluded whatever their type or setter.
    ''' </summary>
    Private Shared ReadOnly SensitivePropertyFragments As String() = {
        "Connection", "Credential", "Password", "AccessToken", "ApiKey", "DataSource", "DataProvider",
        "Script", "Event", "Delegate"}
    ''' <summary>
    ''' Methods with these exact, case-sensitive names are classified read-only diagnostic instead
    ''' of excluded. The reviewed overlay can still promote one of them, as it does for
    ''' SetDashboardState.
    ''' </summary>
    Private Shared ReadOnly TypedMethodNames As New HashSet(Of String)(StringComparer.Ordinal) From {
        "BeginUpdate", "EndUpdate", "SaveToXml", "LoadFromXml", "Refresh", "ReloadData",
        "ReloadDataSource", "SetSelectedTabPage", "GetSelectedTabPage", "GetSelectedTabPageIndex",
        "GetDashboardState", "SetDashboardState"}

    Private ReadOnly _manifest As VisualizeDesignerCapabilityManifest
    ''' <summary>
    ''' Case-insensitive id lookup used by card building and id normalization. It stays Nothing
    ''' until the end of the constructor.
    ''' </summary>
    Private ReadOnly _capabilityById As Dictionary(Of String, VisualizeDesignerCapabilityDescriptor)

    Public Shared ReadOnly Property [Default] As VisualizeDesignerCapabilityCatalog
        Get
            Return LazyDefault.Value
        End Get
    End Property

    Public ReadOnly Property ProductVersion As String Implements IVisualizeCapabilityCatalog.ProductVersion
        Get
            Return _manifest.ProductVersion
        End Get
    End Property

    Public ReadOnly Property Manifest As VisualizeDesignerCapabilityManifest Implements IVisualizeCapabilityCatalog.Manifest
        Get
            Return _manifest
        End Get
    End Property

    ''' <summary>
    ''' The order is fixed: the manifest must exist before the fingerprint is hashed, and the
    ''' fingerprint must exist before the compatibility flag is set. ToDictionary throws if two
    ''' descriptors share an id ignoring case.
    ''' </summary>
    Public Sub New()
        _manifest = BuildManifest()
        _manifest.ClassificationFingerprint = CalculateClassificationFingerprint(_manifest.Members)
        ' All three checks must pass. A matching version with one extra discovered member, or one
        ' changed reason string, still marks the catalog incompatible.
        _manifest.BaselineCompatible =
            String.Equals(_manifest.ProductVersion, BaselineProductVersion, StringComparison.Ordinal) AndAlso
            _manifest.Members.Count = BaselineMemberCount AndAlso
            String.Equals(_manifest.ClassificationFingerprint, BaselineClassificationFingerprint, StringComparison.Ordinal)
        _capabilityById = _manifest.Capabilities.ToDictionary(
            Function(item) item.Id, StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Lists every capability family as one Markdown bullet, sorted by ordinal id. TrimEnd removes
    ''' the final line break so callers can append their own text.
    ''' </summary>
    Public Function BuildNavigationIndex() As String Implements IVisualizeCapabilityCatalog.BuildNavigationIndex
        EnsureBaselineCompatibility()

        Dim builder = New StringBuilder()
        builder.AppendLine("## Available local capability families")
        For Each capability In _manifest.Capabilities.OrderBy(Function(item) item.Id, StringComparer.Ordinal)
            builder.AppendLine($"- `{capability.Id}` — {capability.Description}")
        Next

        Return builder.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Produces a Markdown card for each requested capability that is still known after
    ''' normalization. The cards follow the caller's order of first occurrence, and unknown or
    ''' duplicate ids produce nothing.
    ''' </summary>
    Public Function BuildCapabilityCards(capabilityIds As IEnumerable(Of String)) As String Implements IVisualizeCapabilityCatalog.BuildCapabilityCards
        EnsureBaselineCompatibility()

        Dim selectedIds = NormalizeCapabilityIds(capabilityIds)
        Dim builder = New StringBuilder()
        builder.AppendLine("## Selected DevExpress capability cards")
        builder.AppendLine($"Catalog version: `{ProductVersion}`. These cards are generated locally from the installed public DevExpress API and XML documentation.")
        For Each capabilityId In selectedIds
            ' Cannot miss, because NormalizeCapabilityIds already dropped ids absent from this
            ' dictionary.
            Dim capability = _capabilityById(capabilityId)
            builder.AppendLine()
            builder.AppendLine($"### `{capability.Id}` — {capability.DisplayName}")
            builder.AppendLine(capability.Description)
            If capability.OperationNames.Count > 0 Then
                builder.AppendLine($"Supported host operations: {String.Join(", ", capability.OperationNames.Select(Function(value) $"`{value}`"))}")
            End If
            ' The id keeps the caller's casing, such as `Data.Binding`; the comparison still
            ' matches because Option Compare Text ignores case.
            If capabilityId = "data.binding" Then
                ' Reflects over the core Dashboard assembly at call time. For each concrete
                ' window-definition type it lists the names of its `DefinitionMode` enum, and
                ' skips types whose property is missing or is not an enum.
                For Each windowType As Type In GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetTypes().Where(Function(value) GetType(DevExpress.DashboardCommon.MeasureCalculationWindowDefinition).IsAssignableFrom(value) AndAlso Not value.IsAbstract)
                    Dim modeType = windowType.GetProperty("DefinitionMode")?.PropertyType
                    If modeType IsNot Nothing AndAlso modeType.IsEnum Then
                        builder.AppendLine($"Native window `{windowType.Name}` DefinitionMode values: {String.Join(", ", [Enum].GetNames(modeType))}.")
                    End If
                Next
                ' Only concrete calculation types with a public parameterless constructor are
                ' listed, matching the types the reviewed overlay treats as configurable.
                builder.AppendLine($"Native scalar calculation types: {String.Join(", ", GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetTypes().Where(Function(value) GetType(DevExpress.DashboardCommon.MeasureCalculation).IsAssignableFrom(value) AndAlso Not value.IsAbstract AndAlso value.GetConstructor(Type.EmptyTypes) IsNot Nothing).[Select](Function(value) value.Name))}")
            End If
            If capabilityId = "formatting" Then
                ' Condition and style type lists apply the same filter as calculations: assignable
                ' to the base type, not abstract, and with a public parameterless constructor.
                builder.AppendLine($"Native scalar condition types: {String.Join(", ", GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetTypes().Where(Function(value) GetType(DevExpress.DashboardCommon.FormatConditionBase).IsAssignableFrom(value) AndAlso Not value.IsAbstract AndAlso value.GetConstructor(Type.EmptyTypes) IsNot Nothing).[Select](Function(value) value.Name))}")
                builder.AppendLine($"Native scalar style types: {String.Join(", ", GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetTypes().Where(Function(value) GetType(DevExpress.DashboardCommon.StyleSettingsBase).IsAssignableFrom(value) AndAlso Not value.IsAbstract AndAlso value.GetConstructor(Type.EmptyTypes) IsNot Nothing).[Select](Function(value) value.Name))}")
            End If

            ' Members are attributed to a card by their CapabilityId, which ResolveCapabilityId
            ' set from the declaring type's name during discovery.
            Dim members = _manifest.Members.Where(Function(item) String.Equals(item.CapabilityId, capabilityId, StringComparison.OrdinalIgnoreCase)).ToList()
            ' Actionable means every classification except excluded and read-only diagnostic:
            ' typed adapter, generic declarative, native designer command and dedicated adapter.
            Dim actionable = members.Where(Function(member) member.Classification <> Excluded AndAlso member.Classification <> ReadOnlyDiagnostic).ToList()
            Dim readOnlyDiagnostics = members.Where(Function(member) member.Classification = ReadOnlyDiagnostic).Count()
            Dim excludedMembers = members.Where(Function(member) member.Classification = Excluded).Count()
            ' The three counts add up to all members of this capability. For example, 40 members
            ' with 10 read-only and 5 excluded report 25 actionable.
            builder.AppendLine($"Catalog classification: {actionable.Count} actionable or adapter-relevant members; {readOnlyDiagnostics} read-only diagnostics and {excludedMembers} unsafe/arbitrary members remain unavailable and are documented in the coverage report.")

            ' Members are grouped under their declaring type's full name, and the groups are
            ' ordered by ordinal name. Within a group, rows are sorted by member kind and then by
            ' member name.
            For Each group In actionable.GroupBy(Function(member) member.TypeName).OrderBy(Function(grouping) grouping.Key, StringComparer.Ordinal)
                builder.AppendLine($"- `{group.Key}`")
                For Each member In group.OrderBy(Function(value) value.MemberKind, StringComparer.Ordinal).ThenBy(Function(value) value.MemberName, StringComparer.Ordinal)
                    Dim row = $"{member.MemberKind} `{member.MemberName}` ({member.ValueType}) — {member.Classification}"
                    If Not String.IsNullOrWhiteSpace(member.Reason) Then row &= $" — {member.Reason}"
                    ' Documentation text is appended only for generic declarative rows, because
                    ' those members are set directly from model output without a dedicated adapter
                    ' description.
                    If member.Classification = GenericDeclarativeSupported _
                        AndAlso Not String.IsNullOrWhiteSpace(member.Documentation) Then
                        row &= $" — {member.Documentation}"
                    End If

                    builder.AppendLine("  - " & row)
                Next
            Next
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Mutates and returns the same selection object. A null selection gets the complete selection
    ''' instead.
    ''' </summary>
    Public Function NormalizeSelection(selection As VisualizeDesignerCapabilitySelection) As VisualizeDesignerCapabilitySelection Implements IVisualizeCapabilityCatalog.NormalizeSelection
        If selection Is Nothing Then Return CreateCompleteSelection()

        selection.capabilityIds = NormalizeCapabilityIds(selection.capabilityIds)

        ' If normalization removed everything, for example because only unknown ids were sent,
        ' every capability is selected rather than none.
        If selection.capabilityIds.Count = 0 Then
            selection.capabilityIds = _manifest.Capabilities.[Select](Function(item) item.Id).ToList()
        End If

        ' Choosing an XML or command capability forces its flag on even when the caller sent
        ' False. A False flag survives only if that capability is not selected. For example,
        ' `{"filters"}` with includeFullDashboardXml False stays False.
        If selection.capabilityIds.Contains("advanced.xml", StringComparer.OrdinalIgnoreCase) Then
            selection.includeFullDashboardXml = True
        End If
        If selection.capabilityIds.Contains("designer.commands", StringComparer.OrdinalIgnoreCase) Then
            selection.includeNativeCommands = True
        End If
        ' Flags the caller left unset default to True.
        If selection.includeFullDashboardXml Is Nothing Then selection.includeFullDashboardXml = True
        If selection.includeNativeCommands Is Nothing Then selection.includeNativeCommands = True
        If selection.includeKnowledgeExamples Is Nothing Then selection.includeKnowledgeExamples = True

        Return selection
    End Function

    ''' <summary>
    ''' Used both for a null selection and as a routing fallback. It contains every capability id
    ''' with all three flags set.
    ''' </summary>
    Public Function CreateCompleteSelection() As VisualizeDesignerCapabilitySelection Implements IVisualizeCapabilityCatalog.CreateCompleteSelection
        Return New VisualizeDesignerCapabilitySelection() With {
            .capabilityIds = _manifest.Capabilities.[Select](Function(item) item.Id).ToList(),
            .includeFullDashboardXml = True,
            .includeNativeCommands = True,
            .includeKnowledgeExamples = True,
            .rationale = "Complete capability fallback preserves dashboard outcome when routing is unavailable."
        }
    End Function

    Public Function BuildManifestJson() As String Implements IVisualizeCapabilityCatalog.BuildManifestJson
        ' Serializes the whole manifest, including members, documentation text and the
        ' fingerprint, with the shared indented JSON options.
        Return System.Text.Json.JsonSerializer.Serialize(_manifest, VisualizeDesignerJson.IndentedOptions)
    End Function

    Public Function BuildMutationSchemaJson() As String Implements IVisualizeCapabilityCatalog.BuildMutationSchemaJson
        ' Starts recursion with an empty set of active types. The root contract type is expected
        ' to map to an object node, and DirectCast would throw otherwise.
        Dim schema = DirectCast(BuildMutationSchemaNode(GetType(VisualizeDesignerAssistantContract), New HashSet(Of Type)()), JsonObject)
        ' Inserting at indexes 0 and 1 places the schema dialect and title ahead of the generated
        ' `type`, `properties` and `required` keys in the output.
        schema.Insert(0, "$schema", CType("https://json-schema.org/draft/2020-12/schema", JsonNode))
        schema.Insert(1, "title", CType("Visualize Designer mutation plan", JsonNode))

        Return schema.ToJsonString(VisualizeDesignerJson.IndentedOptions)
    End Function

    ''' <summary>
    ''' Maps a CLR type to a JSON Schema node by recursive reflection. The order of checks matters:
    ''' nullable types are unwrapped first, and enums are matched before the integer types so they
    ''' produce their names instead of `integer`.
    ''' </summary>
    Private Shared Function BuildMutationSchemaNode(valueType As Type, activeTypes As HashSet(Of Type)) As JsonNode
        Dim underlyingType = Nullable.GetUnderlyingType(valueType)
        If underlyingType IsNot Nothing Then valueType = underlyingType

        If valueType Is GetType(String) OrElse valueType Is GetType(Char) OrElse
            valueType Is GetType(Date) OrElse valueType Is GetType(DateTimeOffset) OrElse
            valueType Is GetType(Guid) OrElse valueType Is GetType(TimeSpan) Then
            ' Dates, times, GUIDs and characters are carried as strings and later parsed by
            ' ConvertPropertyValue.
            Return New JsonObject() From {{"type", "string"}}
        End If
        If valueType Is GetType(Boolean) Then
            Return New JsonObject() From {{"type", "boolean"}}
        End If
        If valueType.IsEnum Then
            Dim values = New JsonArray()
            For Each name In [Enum].GetNames(valueType)
                values.Add(name)
            Next

            ' For example, an enum with members A and B produces
            ' `{"type":"string","enum":["A","B"]}`.
            Return New JsonObject() From {{"type", "string"}, {"enum", values}}
        End If
        If valueType Is GetType(Byte) OrElse valueType Is GetType(SByte) OrElse
            valueType Is GetType(Short) OrElse valueType Is GetType(UShort) OrElse
            valueType Is GetType(Integer) OrElse valueType Is GetType(UInteger) OrElse
            valueType Is GetType(Long) OrElse valueType Is GetType(ULong) Then
            Return New JsonObject() From {{"type", "integer"}}
        End If
        If valueType Is GetType(Single) OrElse valueType Is GetType(Double) OrElse valueType Is GetType(Decimal) Then
            Return New JsonObject() From {{"type", "number"}}
        End If

        ' Arrays use their element type. Any generic type implementing IEnumerable uses its first
        ' generic argument, so `List(Of String)` becomes an array whose items are strings.
        Dim elementType As Type = Nothing
        If valueType.IsArray Then
            elementType = valueType.GetElementType()
        ElseIf valueType.IsGenericType AndAlso GetType(System.Collections.IEnumerable).IsAssignableFrom(valueType) Then
            elementType = valueType.GetGenericArguments().FirstOrDefault()
        End If
        If elementType IsNot Nothing Then
            Return New JsonObject() From {{"type", "array"}, {"items", BuildMutationSchemaNode(elementType, activeTypes)}}
        End If

        ' activeTypes holds only the types on the current recursion path. A type that reaches
        ' itself through its properties throws. Because Finally removes the type again, two
        ' sibling properties of the same type are each expanded without error.
        If activeTypes.Contains(valueType) Then
            Throw New InvalidOperationException($"Recursive mutation schema type `{valueType.FullName}` is not supported.")
        End If

        activeTypes.Add(valueType)
        Try
            Dim properties = New JsonObject()
            Dim required = New JsonArray()
            ' Includes public, readable, non-indexed instance properties in metadata-token order.
            ' Every such property is listed as required and extra properties are rejected, so the
            ' schema demands the full shape of each object.
            For Each propertyInfo In valueType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(item) item.CanRead AndAlso item.GetIndexParameters().Length = 0).OrderBy(Function(item) item.MetadataToken)
                properties(propertyInfo.Name) = BuildMutationSchemaNode(propertyInfo.PropertyType, activeTypes)
                required.Add(propertyInfo.Name)
            Next

            Return New JsonObject() From {
                {"type", "object"},
                {"additionalProperties", False},
                {"properties", properties},
                {"required", required}
            }
        Finally
            activeTypes.Remove(valueType)
        End Try
    End Function

    ''' <summary>
    ''' Renders a Markdown coverage report from the manifest. It does not check the baseline, so it
    ''' can still be produced after a mismatch and shows the flag and fingerprint in its totals.
    ''' </summary>
    Public Function BuildCoverageReport() As String Implements IVisualizeCapabilityCatalog.BuildCoverageReport
        Dim builder = New StringBuilder()
        builder.AppendLine($"# DevExpress Dashboard Capability Coverage {ProductVersion}")
        builder.AppendLine()
        ' The `O` format writes the UTC generation time in round-trip ISO 8601 form.
        builder.AppendLine($"Generated: {_manifest.GeneratedAtUtc:O}")
        builder.AppendLine()
        builder.AppendLine("Every discovered public member declared by a Dashboard design-surface type is classified. A classification is an execution policy, not a promise to invoke arbitrary .NET members.")
        builder.AppendLine()
        builder.AppendLine("## Documentation and example provenance")
        ' Lists only the documentation files that LoadDocumentation actually found on disk.
        For Each source In _manifest.DocumentationSources
            builder.AppendLine($"- Installed version-matched XML documentation: `{source}`")
        Next
        builder.AppendLine("- Optional engineering reference: https://api.devexpress.com/mcp/docs?v=25.2")
        builder.AppendLine("- DevExpress MCP configuration: https://docs.devexpress.com/GeneralInformation/405551/help-resources/dev-express-documentation-mcp-server-configure-an-ai-powered-assistant")
        builder.AppendLine("- Pie binding example: https://github.com/DevExpress-Examples/winforms-dashboard-bind-pie-item-to-data-in-code")
        builder.AppendLine("- Dashboard-to-tab merge example: https://github.com/DevExpress-Examples/winforms-dashboard-designer-merge-dashboards-to-tabs")
        builder.AppendLine("- Public examples are provenance only. Review their licenses before incorporating source; production catalog generation remains local and offline.")
        builder.AppendLine()
        builder.AppendLine("## Totals")
        builder.AppendLine($"- Baseline compatible: {_manifest.BaselineCompatible}")
        builder.AppendLine($"- Classification fingerprint: `{_manifest.ClassificationFingerprint}`")
        ' One count per classification value, sorted by ordinal. The counts add up to the manifest
        ' member total.
        For Each group In _manifest.Members.GroupBy(Function(member) member.Classification).OrderBy(Function(item) item.Key, StringComparer.Ordinal)
            builder.AppendLine($"- {group.Key}: {group.Count()}")
        Next

        builder.AppendLine()
        builder.AppendLine("## Capability families")
        For Each capability In _manifest.Capabilities.OrderBy(Function(item) item.Id, StringComparer.Ordinal)
            Dim members = _manifest.Members.Where(Function(item) String.Equals(item.CapabilityId, capability.Id, StringComparison.OrdinalIgnoreCase)).ToList()
            builder.AppendLine($"- `{capability.Id}`: {members.Count} classified members")
        Next

        builder.AppendLine()
        builder.AppendLine("## Members requiring a dedicated adapter")
        ' Uses the default string comparer for ordering here, whereas the capability lists above
        ' order ids with the ordinal comparer.
        For Each member In _manifest.Members.Where(Function(value) value.Classification = DedicatedAdapterRequired).OrderBy(Function(value) value.TypeName).ThenBy(Function(value) value.MemberName)
            builder.AppendLine($"- `{member.TypeName}.{member.MemberName}` ({member.ValueType}) — {member.Reason}")
        Next

        builder.AppendLine()
        builder.AppendLine("## Explicit exclusions")
        For Each member In _manifest.Members.Where(Function(value) value.Classification = Excluded).OrderBy(Function(value) value.TypeName).ThenBy(Function(value) value.MemberName)
            builder.AppendLine($"- `{member.TypeName}.{member.MemberName}` — {member.Reason}")
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Decides whether a dotted property path from rootType may be set through the generic scalar
    ''' adapter. On False, reason holds the explanation. Only the last segment's classification
    ''' decides success.
    ''' </summary>
    Public Function IsGenericPropertyPathSupported(rootType As Type, propertyPath As String, ByRef reason As String) As Boolean
        reason = ""
        If Not _manifest.BaselineCompatible Then
            reason = "the installed DevExpress Dashboard API no longer matches the reviewed 25.2.3 capability baseline"
            Return False
        End If

        If rootType Is Nothing OrElse String.IsNullOrWhiteSpace(propertyPath) Then
            reason = "a target type and property path are required"
            Return False
        End If

        Dim currentType = rootType
        ' Segments are trimmed and empty segments are dropped, so `Title..Text` is read as
        ' `Title.Text`. A path made only of dots and spaces yields no segments, skips the loop and
        ' returns True.
        Dim segments = propertyPath.Split("."c).Select(Function(segment) segment.Trim()).Where(Function(segment) segment.Length > 0).ToArray()
        For index = 0 To segments.Length - 1
            ' Matching ignores case, so `title` finds `Title`. Later steps use propertyInfo.Name,
            ' which has the declared casing.
            Dim propertyInfo = currentType.GetProperty(segments(index), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If propertyInfo Is Nothing OrElse propertyInfo.GetIndexParameters().Length > 0 Then
                reason = $"public property `{segments(index)}` was not found on `{currentType.FullName}`"
                Return False
            End If

            ' The final segment is classified from the manifest; intermediate segments need a
            ' public getter and must not be excluded.
            If index = segments.Length - 1 Then
                ' The manifest entry carries reviewed overrides. For example, a FormatRules
                ' property reclassified as typed adapter supported is refused here even if its
                ' type would be scalar.
                Dim classified = FindManifestProperty(currentType, propertyInfo)
                If classified.Classification = GenericDeclarativeSupported Then Return True
                reason = classified.Reason
                Return False
            End If

            ' An intermediate segment only needs to be read, so a read-only diagnostic property is
            ' acceptable. It must still have a public getter.
            If propertyInfo.GetMethod Is Nothing OrElse Not propertyInfo.GetMethod.IsPublic Then
                reason = $"nested property `{segments(index)}` is not publicly readable"
                Return False
            End If
            ' Intermediate steps use a fresh classification instead of the manifest, and they
            ' block only on exclusions such as indexed or sensitive-name properties.
            Dim stepClassified = ClassifyProperty(propertyInfo)
            If stepClassified.Classification = Excluded Then
                reason = stepClassified.Reason
                Return False
            End If

            ' Unwraps Nullable so the next segment is looked up on the value type itself.
            currentType = If(Nullable.GetUnderlyingType(propertyInfo.PropertyType), propertyInfo.PropertyType)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks from the owner type up its base chain and returns the first manifest property entry
    ''' declared at that level. The EndsWith check matches both `property` and the synthesized
    ''' `inherited property` kind. If the type is not in the manifest, it falls back to
    ''' ClassifyProperty, which carries none of the reviewed overrides.
    ''' </summary>
    Private Function FindManifestProperty(ownerType As Type, propertyInfo As PropertyInfo) As VisualizeDesignerCapabilityMember
        Dim candidate = ownerType
        While candidate IsNot Nothing
            Dim match = _manifest.Members.FirstOrDefault(Function(item) item.MemberKind IsNot Nothing AndAlso item.MemberKind.EndsWith("property", StringComparison.Ordinal) AndAlso String.Equals(item.TypeName, candidate.FullName, StringComparison.Ordinal) AndAlso String.Equals(item.MemberName, propertyInfo.Name, StringComparison.Ordinal))
            If match IsNot Nothing Then Return match
            candidate = candidate.BaseType
        End While
        Return ClassifyProperty(propertyInfo)
    End Function

    ''' <summary>
    ''' Called before output that drives model-facing mutations. The message reports both the
    ''' installed triple and the baseline triple for comparison.
    ''' </summary>
    Private Sub EnsureBaselineCompatibility()
        If Not _manifest.BaselineCompatible Then
            Throw New InvalidOperationException($"Installed DevExpress Dashboard capability surface `{_manifest.ProductVersion}`/{_manifest.Members.Count}/{_manifest.ClassificationFingerprint} does not match reviewed baseline `{BaselineProductVersion}`/{BaselineMemberCount}/{BaselineClassificationFingerprint}. Regenerate and review the catalog before model-facing mutations are enabled.")
        End If
    End Sub

    ''' <summary>
    ''' Each member becomes seven pipe-joined fields, with nulls written as empty strings. The rows
    ''' are sorted ordinally and joined with LF, and the UTF-8 bytes are hashed and written as
    ''' lowercase hex. Sorting makes discovery order irrelevant. Documentation and OperationNames
    ''' are left out, so documentation edits do not change the fingerprint, but reason text does.
    ''' </summary>
    Private Shared Function CalculateClassificationFingerprint(members As IEnumerable(Of VisualizeDesignerCapabilityMember)) As String
        Dim rows = (If(members, Enumerable.Empty(Of VisualizeDesignerCapabilityMember)())).[Select](Function(member) String.Join("|", {member.CapabilityId, member.TypeName, member.MemberKind, member.MemberName, member.ValueType, member.Classification, member.Reason}.Select(Function(value) If(value, "")))).OrderBy(Function(line) line, StringComparer.Ordinal)
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(String.Join(vbLf, rows)))).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Parses a model-supplied string into targetType. Parse failures throw the underlying
    ''' FormatException or ArgumentException.
    ''' </summary>
    Public Shared Function ConvertPropertyValue(value As String, targetType As Type) As Object
        If targetType Is Nothing Then Throw New ArgumentNullException(NameOf(targetType))
        Dim underlyingType = Nullable.GetUnderlyingType(targetType)
        ' For Nullable targets, a null or blank string means no value. For example, an empty
        ' string targeting `Integer?` returns Nothing, while the same string targeting `Integer`
        ' throws.
        If underlyingType IsNot Nothing Then
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            targetType = underlyingType
        End If
        ' A null value for a non-nullable String target becomes an empty string.
        If targetType Is GetType(String) Then Return If(value, "")
        If targetType Is GetType(Boolean) Then Return Boolean.Parse(value)
        ' Enum names are matched ignoring case, and numeric strings are also accepted by
        ' Enum.Parse.
        If targetType.IsEnum Then Return [Enum].Parse(targetType, value, True)
        If targetType Is GetType(Color) Then
            ' A leading `#` is parsed as an HTML color, as in `#FF0000`. Any other text must be a
            ' known color name, so `Red` succeeds and an unknown name throws FormatException.
            If value.StartsWith("#", StringComparison.Ordinal) Then Return ColorTranslator.FromHtml(value)
            Dim namedColor = Color.FromName(value)
            If Not namedColor.IsKnownColor Then Throw New FormatException($"Unknown color name `{value}`.")
            Return namedColor
        End If
        If targetType Is GetType(Font) Then Return New FontConverter().ConvertFromInvariantString(value)
        If targetType Is GetType(Guid) Then Return Guid.Parse(value)
        ' RoundtripKind keeps the kind implied by the text, so a trailing `Z` yields a UTC Date
        ' instead of local time.
        If targetType Is GetType(Date) Then Return Date.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        If targetType Is GetType(TimeSpan) Then Return TimeSpan.Parse(value, CultureInfo.InvariantCulture)

        ' For any other type, a TypeConverter that accepts strings is tried with the invariant
        ' culture before falling back to Convert.ChangeType.
        Dim converter = TypeDescriptor.GetConverter(targetType)
        If converter IsNot Nothing AndAlso converter.CanConvertFrom(GetType(String)) Then Return converter.ConvertFromInvariantString(value)
        Return Convert.ChangeType(value, targetType, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Trims each id, treats null as empty, drops ids that are not known capabilities, and removes
    ''' case-insensitive duplicates, keeping the first spelling. For example, `{" Filters ",
    ''' "filters", "nope", Nothing}` becomes `{"Filters"}`. While _capabilityById is still Nothing,
    ''' ids are not filtered.
    ''' </summary>
    Private Function NormalizeCapabilityIds(values As IEnumerable(Of String)) As List(Of String)
        If values Is Nothing Then values = Enumerable.Empty(Of String)()

        Return values.[Select](Function(value) (If(value, "")).Trim()).Where(Function(value) _capabilityById Is Nothing OrElse _capabilityById.ContainsKey(value)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Discovery pipeline: load documentation, collect candidate assemblies, keep design-surface
    ''' types whose type id appears in the documentation, classify each declared member, then apply
    ''' the reviewed overlay.
    ''' </summary>
    Private Shared Function BuildManifest() As VisualizeDesignerCapabilityManifest
        TraceCatalog("starting manifest")
        Dim manifest = New VisualizeDesignerCapabilityManifest() With {
            .ProductVersion = GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetName().Version.ToString(),
            .GeneratedAtUtc = Date.UtcNow,
            .Capabilities = CreateCapabilityDescriptors()
        }

        ' Documentation has to load first, because a type is discovered only if a `T:` id for it
        ' exists in the loaded XML. Public types without documentation are left out of the
        ' manifest entirely.
        Dim documentation = LoadDocumentation(manifest.DocumentationSources)
        TraceCatalog($"loaded documentation entries: {documentation.Count}")
        Dim assemblies = ResolveDashboardAssemblies()
        Dim typeNames = New HashSet(Of String)(documentation.Keys.Where(Function(id) id.StartsWith("T:", StringComparison.Ordinal)).[Select](Function(id) id.Substring(2)), StringComparer.Ordinal)
        ' Also tries the name with `+` replaced by `.`, since documentation ids write nested types
        ' with dots. Distinct removes types reached through several assemblies, and the ordinal
        ' sort keeps member order deterministic.
        Dim designTypes = assemblies.SelectMany(Function(assembly) GetLoadableTypes(assembly)).Where(Function(type) IsDashboardDesignSurfaceType(type) AndAlso (typeNames.Contains(type.FullName) OrElse typeNames.Contains(type.FullName.Replace("+", ".")))).Distinct().OrderBy(Function(value) value.FullName, StringComparer.Ordinal).ToList()
        TraceCatalog($"discovered types: {designTypes.Count}")

        For Each designType In designTypes
            Dim capabilityId = ResolveCapabilityId(designType)

            ' DeclaredOnly lists an inherited property under its declaring type only, and only if
            ' that type is discovered too.
            For Each propertyInfo In designType.GetProperties(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                Dim member = ClassifyProperty(propertyInfo)
                member.CapabilityId = capabilityId
                member.TypeName = designType.FullName
                member.Documentation = ResolveDocumentation(documentation, $"P:{GetDocumentationTypeName(designType)}.{propertyInfo.Name}")
                manifest.Members.Add(member)
            Next

            ' IsSpecialName removes property accessors, event add and remove methods, and
            ' operators. Each overload becomes its own member with the same name.
            For Each methodInfo In designType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance).Where(Function(method) Not method.IsSpecialName)
                manifest.Members.Add(New VisualizeDesignerCapabilityMember() With {
                    .CapabilityId = capabilityId,
                    .TypeName = designType.FullName,
                    .MemberKind = "method",
                    .MemberName = methodInfo.Name,
                    .ValueType = methodInfo.ReturnType.FullName,
                    .Classification = If(TypedMethodNames.Contains(methodInfo.Name), ReadOnlyDiagnostic, Excluded),
                    .Reason = If(TypedMethodNames.Contains(methodInfo.Name), "host lifecycle or diagnostics only; not a callable model operation", "arbitrary method invocation is not exposed to model output"),
                    .Documentation = ResolveDocumentation(documentation, BuildMethodDocumentationId(designType, methodInfo))
                })
            Next

            ' Every event is excluded, whatever its name or handler type.
            For Each eventInfo In designType.GetEvents(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                manifest.Members.Add(New VisualizeDesignerCapabilityMember() With {
                    .CapabilityId = capabilityId,
                    .TypeName = designType.FullName,
                    .MemberKind = "event",
                    .MemberName = eventInfo.Name,
                    .ValueType = eventInfo.EventHandlerType?.FullName,
                    .Classification = Excluded,
                    .Reason = "event and delegate injection is not exposed to model output",
                    .Documentation = ResolveDocumentation(documentation, $"E:{GetDocumentationTypeName(designType)}.{eventInfo.Name}")
                })
            Next
        Next

        ' Runs after all discovery, so reviewed overrides replace the automatic classifications.
        ' It may also add a synthesized member, which changes the member count and the
        ' fingerprint.
        ApplyReviewedTypedAdapterClassifications(manifest.Members)
        TraceCatalog($"classified members: {manifest.Members.Count}")
        Return manifest
    End Function

    ''' <summary>
    ''' Three passes per member, where later passes win. The first promotes scalar settings on
    ''' concrete condition, style and calculation types. The second handles FormatRules and
    ''' short-name mappings. The third handles fully qualified reviewed structure properties.
    ''' </summary>
    Private Shared Sub ApplyReviewedTypedAdapterClassifications(members As IEnumerable(Of VisualizeDesignerCapabilityMember))
        ' Keys use the declaring type's short name and the member name. Member kind is not checked
        ' here, so the `DashboardDesigner.SetDashboardState` method goes from read-only diagnostic
        ' to typed adapter supported with three selection operations.
        Dim mappings = New Dictionary(Of String, String())(StringComparer.Ordinal) From {
            {"Dashboard.Parameters", {"upsert_parameter", "remove_parameter", "set_parameter_value"}},
            {"DashboardObjectDataSource.Filter", {"set_data_source_filter"}},
            {"DataDashboardItem.HiddenDimensions", {"add_hidden_dimension", "remove_hidden_data_item"}},
            {"DataDashboardItem.HiddenMeasures", {"add_hidden_measure", "remove_hidden_data_item"}},
            {"DataDashboardItem.FilterString", {"set_item_filter"}},
            {"DataDashboardItem.VisibleDataFilterString", {"set_visible_data_filter"}},
            {"Measure.FilterString", {"set_measure_filter"}},
            {"Measure.Calculation", {"configure_measure_calculation"}},
            {"Measure.WindowDefinition", {"configure_measure_calculation"}},
            {"Dashboard.ColorScheme", {"set_color_scheme_entry", "clear_color_scheme"}},
            {"DashboardDesigner.SetDashboardState", {"set_filter_selection", "clear_filter_selection", "set_range_selection"}}
        }
        Dim reviewedWritableCoreSurface = New HashSet(Of String)(StringComparer.Ordinal) From {
            "DevExpress.DashboardCommon.GridDashboardItem.Columns",
            "DevExpress.DashboardCommon.GridColumnBase.Name",
            "DevExpress.DashboardCommon.Card.LayoutTemplate",
            "DevExpress.DashboardCommon.DashboardLayoutNode.Weight",
            "DevExpress.DashboardCommon.ChartPane.Series",
            "DevExpress.DashboardCommon.ChartPane.PrimaryAxisY",
            "DevExpress.DashboardCommon.ChartPane.SecondaryAxisY",
            "DevExpress.DashboardCommon.SimpleSeries.Value",
            "DevExpress.DashboardCommon.SimpleSeries.SeriesType",
            "DevExpress.DashboardCommon.ChartSeries.PlotOnSecondaryAxis",
            "DevExpress.DashboardCommon.ChartAxis.Title",
            "DevExpress.DashboardCommon.ChartAxis.TitleVisible"
        }
        For Each member In If(members, Enumerable.Empty(Of VisualizeDesignerCapabilityMember)())
            ' The last dot-separated part of the type name. For example,
            ' `DevExpress.DashboardCommon.Measure` with `FilterString` gives the key
            ' `Measure.FilterString`.
            Dim memberKey = $"{member.TypeName.Split("."c).Last()}.{member.MemberName}"
            ' Resolved only in the core Dashboard assembly. Types from other assemblies return
            ' Nothing and skip the first pass.
            Dim declaredType = GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetType(member.TypeName, False)
            If member.MemberKind = "property" AndAlso declaredType IsNot Nothing AndAlso Not declaredType.IsAbstract AndAlso declaredType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                If GetType(DevExpress.DashboardCommon.FormatConditionBase).IsAssignableFrom(declaredType) OrElse
                    GetType(DevExpress.DashboardCommon.StyleSettingsBase).IsAssignableFrom(declaredType) OrElse
                    GetType(DevExpress.DashboardCommon.MeasureCalculation).IsAssignableFrom(declaredType) OrElse
                    GetType(DevExpress.DashboardCommon.MeasureCalculationWindowDefinition).IsAssignableFrom(declaredType) Then
                    ' The manifest member came from this type's declared properties, so a property
                    ' with the same name and type full name is expected here. First throws if none
                    ' exists.
                    Dim valueProperty = declaredType.GetProperties(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance).
                        First(Function(value) value.Name = member.MemberName AndAlso value.PropertyType.FullName = member.ValueType)
                    Dim safeType = If(Nullable.GetUnderlyingType(valueProperty.PropertyType), valueProperty.PropertyType)
                    ' A public setter is required. Object-typed properties are accepted here even
                    ' though IsSafeDeclarativeType rejects Object.
                    If valueProperty.SetMethod IsNot Nothing AndAlso valueProperty.SetMethod.IsPublic AndAlso (IsSafeDeclarativeType(safeType) OrElse safeType Is GetType(Object)) Then
                        If GetType(DevExpress.DashboardCommon.FormatConditionBase).IsAssignableFrom(declaredType) OrElse
                            GetType(DevExpress.DashboardCommon.StyleSettingsBase).IsAssignableFrom(declaredType) Then
                            member.Classification = TypedAdapterSupported
                            member.OperationNames = New List(Of String) From {"upsert_format_rule"}
                            member.Reason = "native scalar condition/style configuration through upsert_format_rule; not an arbitrary set_properties target"
                        ElseIf GetType(DevExpress.DashboardCommon.MeasureCalculation).IsAssignableFrom(declaredType) OrElse
                            GetType(DevExpress.DashboardCommon.MeasureCalculationWindowDefinition).IsAssignableFrom(declaredType) Then
                            member.Classification = TypedAdapterSupported
                            member.OperationNames = New List(Of String) From {"configure_measure_calculation"}
                            member.Reason = "native scalar calculation/window configuration through configure_measure_calculation"
                        End If
                    End If
                End If
            End If

            ' A FormatRules property on any type gets both rule operations, whatever the earlier
            ' pass set.
            If member.MemberKind = "property" AndAlso member.MemberName = "FormatRules" Then
                member.Classification = TypedAdapterSupported
                member.OperationNames = New List(Of String) From {"upsert_format_rule", "remove_format_rule"}
                member.Reason = "named native rules with scalar condition/style settings; complex range/stop collections use validated Dashboard XML"
            ElseIf mappings.ContainsKey(memberKey) Then
                member.Classification = TypedAdapterSupported
                member.OperationNames = mappings(memberKey).ToList()
                member.Reason = "executable host operations: " & String.Join(", ", member.OperationNames)
            End If

            ' Matches the full type name, unlike the mappings above. The operation names then come
            ' from a Select Case on the short key.
            If String.Equals(member.MemberKind, "property", StringComparison.Ordinal) _
                AndAlso reviewedWritableCoreSurface.Contains($"{member.TypeName}.{member.MemberName}") Then
                member.Classification = TypedAdapterSupported
                member.Reason = "set only through a reviewed structure-aware Visualize mutation adapter"
                Select Case memberKey
                    Case "Card.LayoutTemplate"
                        member.OperationNames = New List(Of String) From {"set_card_layout_template"}
                    Case "DashboardLayoutNode.Weight"
                        member.OperationNames = New List(Of String) From {"set_layout_weights"}
                    Case "GridDashboardItem.Columns", "GridColumnBase.Name"
                        member.OperationNames = New List(Of String) From {"configure_grid_columns"}
                    Case "ChartPane.PrimaryAxisY", "ChartPane.SecondaryAxisY", "ChartAxis.Title", "ChartAxis.TitleVisible"
                        member.OperationNames = New List(Of String) From {"configure_chart_axes"}
                    ' Case Else covers the four remaining reviewed entries: ChartPane.Series,
                    ' SimpleSeries.Value, SimpleSeries.SeriesType and
                    ' ChartSeries.PlotOnSecondaryAxis. All four map to add_chart_series.
                    Case Else
                        member.OperationNames = New List(Of String) From {"add_chart_series"}
                End Select
            End If
        Next

        ' Runs after the loop has finished enumerating, so adding is allowed. If
        ' GridColumnBase.Name was not discovered as a declared property, an entry is synthesized
        ' with kind `inherited property`. FindManifestProperty can then still find it. The cast
        ' requires the caller to pass a mutable collection.
        If Not members.Any(Function(member) String.Equals(member.TypeName, "DevExpress.DashboardCommon.GridColumnBase", StringComparison.Ordinal) AndAlso String.Equals(member.MemberName, "Name", StringComparison.Ordinal)) Then
            CType(members, System.Collections.Generic.ICollection(Of VisualizeDesignerCapabilityMember)).Add(New VisualizeDesignerCapabilityMember() With {
                .CapabilityId = "visualization.table",
                .TypeName = "DevExpress.DashboardCommon.GridColumnBase",
                .MemberKind = "inherited property",
                .MemberName = "Name",
                .ValueType = GetType(String).FullName,
                .Classification = TypedAdapterSupported,
                .OperationNames = New List(Of String) From {"configure_grid_columns"},
                .Reason = "grid column caption is set only through configure_grid_columns while preserving the column object"
            })
        End If
    End Sub

    Private Shared Sub TraceCatalog(message As String)
        ' Writes to standard error only when the environment variable is exactly `1`.
        If String.Equals(Environment.GetEnvironmentVariable("VDM_VISUALIZE_CATALOG_TRACE"), "1", StringComparison.Ordinal) Then
            Console.Error.WriteLine($"[visualize-catalog] {message}")
        End If
    End Sub

    ''' <summary>
    ''' The fixed list of capability families and the host operations each one advertises. Ids must
    ''' stay unique ignoring case because the constructor builds a case-insensitive dictionary from
    ''' them.
    ''' </summary>
    Private Shared Function CreateCapabilityDescriptors() As List(Of VisualizeDesignerCapabilityDescriptor)
        Return New List(Of VisualizeDesignerCapabilityDescriptor) From {
            CreateCapability("dashboard.core", "Dashboard", "Dashboard title, parameters, calculated fields, data sources, text, and core options.", "set_dashboard_title", "add_calculated_field", "add_text", "upsert_parameter", "remove_parameter", "set_parameter_value", "set_properties"),
            CreateCapability("dashboard.layout", "Layout", "Layout tree, item sizing, positioning, groups, weights, visibility, and containment.", "add_group", "move_item", "set_layout_weights", "set_properties"),
            CreateCapability("containers.tabs", "Containers and tabs", "Groups, tab containers, tab pages, active-page state, and child placement.", "add_group", "add_tab_container", "add_tab_page", "place_item_in_tab", "set_properties"),
            CreateCapability("data.binding", "Data binding", "Dimensions, measures, summaries, sorting, Top N, calculated fields, hidden roles and native measure calculations.", "bind_native_item", "configure_data_item", "add_calculated_field", "add_hidden_dimension", "add_hidden_measure", "remove_hidden_data_item", "configure_measure_calculation", "set_properties"),
            CreateCapability("visualization.chart", "Charts and pies", "Charts, scatter charts, pies, series, labels, axes, panes, legends, and presentation.", "add_chart", "add_scatter_chart", "add_pie", "add_chart_series", "configure_chart_axes", "set_pie_labels", "set_properties"),
            CreateCapability("visualization.table", "Grid and pivot", "Grid columns, pivot rows and columns, totals, sorting, formatting, and table presentation.", "add_grid", "add_pivot", "bind_native_item", "configure_grid_columns", "set_properties"),
            CreateCapability("visualization.kpi", "Cards and gauges", "Cards, gauges, actual and target measures, ranges, delta options, and KPI presentation.", "add_card", "add_gauge", "set_card_layout_template", "set_properties"),
            CreateCapability("visualization.map", "Maps and treemaps", "Geographic maps, map layers, coordinates, shape attributes, treemaps, and coloring.", "add_treemap", "add_choropleth_map", "add_geo_point_map", "add_bubble_map", "add_pie_map", "bind_native_item", "set_properties"),
            CreateCapability("visualization.image", "Images", "Native unbound and bound images, alternative text, alignment, sizing, and presentation.", "add_image", "add_bound_image", "bind_native_item", "set_properties"),
            CreateCapability("filters", "Filters", "Source-row, item, measure and visible-data filters; native filter controls, parameters and persisted selections/ranges.", "add_combo_filter", "add_list_filter", "add_tree_filter", "add_date_filter", "add_range_filter", "set_data_source_filter", "set_item_filter", "set_measure_filter", "set_visible_data_filter", "add_hidden_dimension", "add_hidden_measure", "remove_hidden_data_item", "upsert_parameter", "remove_parameter", "set_parameter_value", "set_filter_selection", "clear_filter_selection", "set_range_selection", "set_properties"),
            CreateCapability("interactivity", "Interactivity", "Master filtering, drill-down, cross-data-source filtering, selections, and interaction options.", "set_filter_selection", "clear_filter_selection", "set_range_selection", "set_properties"),
            CreateCapability("formatting", "Formatting", "Numeric/date formatting, named native format rules, color scheme entries, fonts, captions, labels and tooltips. Complex condition collections require validated XML.", "configure_data_item", "set_pie_labels", "set_item_caption", "upsert_format_rule", "remove_format_rule", "set_color_scheme_entry", "clear_color_scheme", "set_properties"),
            CreateCapability("designer.commands", "Native Designer commands", "Commands actually connected to the current Dashboard Designer ribbon, context tabs, galleries, and popup menus.", "execute_native_command"),
            CreateCapability("advanced.xml", "Advanced Dashboard XML", "Validated full DevExpress dashboard serialization for public features not yet represented by typed mutations.", "replace_dashboard_xml")
        }
    End Function

    ''' <summary>
    ''' Removes duplicate operation names ignoring case and keeps the first occurrence in the given
    ''' order.
    ''' </summary>
    Private Shared Function CreateCapability(id As String, displayName As String, description As String, ParamArray operations As String()) As VisualizeDesignerCapabilityDescriptor
        Return New VisualizeDesignerCapabilityDescriptor() With {
            .Id = id,
            .DisplayName = displayName,
            .Description = description,
            .OperationNames = operations.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        }
    End Function

    ''' <summary>
    ''' Checks run in this order: indexed, sensitive name, not publicly writable, scalar type, and
    ''' otherwise a complex type. For example, a read-only `ConnectionName` is reported as excluded
    ''' rather than read-only, and a settable String `Caption` becomes generic declarative.
    ''' </summary>
    Private Shared Function ClassifyProperty(propertyInfo As PropertyInfo) As VisualizeDesignerCapabilityMember
        Dim member = New VisualizeDesignerCapabilityMember() With {
            .MemberKind = "property",
            .MemberName = propertyInfo.Name,
            .ValueType = propertyInfo.PropertyType.FullName
        }

        If propertyInfo.GetIndexParameters().Length > 0 Then
            member.Classification = Excluded
            member.Reason = "indexed properties are not accepted in declarative mutation paths"
            Return member
        End If

        If SensitivePropertyFragments.Any(Function(fragment) propertyInfo.Name.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0) Then
            member.Classification = Excluded
            member.Reason = "connection, credential, executable, or data-payload properties require a trusted host workflow"
            Return member
        End If

        ' Covers properties with no setter and those whose setter is not public.
        If propertyInfo.SetMethod Is Nothing OrElse Not propertyInfo.SetMethod.IsPublic Then
            member.Classification = ReadOnlyDiagnostic
            member.Reason = "publicly readable but not publicly writable"
            Return member
        End If

        If IsSafeDeclarativeType(propertyInfo.PropertyType) Then
            member.Classification = GenericDeclarativeSupported
            member.Reason = "set through the reviewed local scalar and enum property adapter"
        Else
            member.Classification = DedicatedAdapterRequired
            member.Reason = "complex object or collection mutation requires a structure-aware adapter"
        End If

        Return member
    End Function

    ''' <summary>
    ''' Nullable is unwrapped first. Primitive types include Boolean, Char and all built-in numeric
    ''' types except Decimal, which is listed separately along with Date, TimeSpan, Guid, Color and
    ''' Font. Object and any collection type are not scalar.
    ''' </summary>
    Private Shared Function IsSafeDeclarativeType(valueType As Type) As Boolean
        Dim underlyingType = Nullable.GetUnderlyingType(valueType)
        If underlyingType IsNot Nothing Then valueType = underlyingType

        If valueType.IsEnum OrElse valueType.IsPrimitive Then Return True
        Return valueType Is GetType(String) OrElse valueType Is GetType(Decimal) OrElse valueType Is GetType(Date) OrElse valueType Is GetType(TimeSpan) OrElse
            valueType Is GetType(Guid) OrElse valueType Is GetType(Color) OrElse valueType Is GetType(Font)
    End Function

    ''' <summary>
    ''' Starts from the core and designer anchor assemblies. It then adds any already-loaded
    ''' assembly whose simple name has one of the three Dashboard suffixes, skipping anything whose
    ''' full name is already present. Assemblies not yet loaded are not found.
    ''' </summary>
    Private Shared Function ResolveDashboardAssemblies() As List(Of Assembly)
        Dim assemblies = New List(Of Assembly) From {
            GetType(DevExpress.DashboardCommon.Dashboard).Assembly,
            GetType(DevExpress.DashboardWin.DashboardDesigner).Assembly
        }

        For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
            Dim name = assembly.GetName().Name
            If name IsNot Nothing _
                AndAlso (name.EndsWith(".Dashboard.v25.2.Core", StringComparison.OrdinalIgnoreCase) _
                            OrElse name.EndsWith(".Dashboard.v25.2.Win", StringComparison.OrdinalIgnoreCase) _
                            OrElse name.EndsWith(".Dashboard.v25.2.Win.Design", StringComparison.OrdinalIgnoreCase)) _
                AndAlso Not assemblies.Any(Function(existing) String.Equals(existing.FullName, assembly.FullName, StringComparison.Ordinal)) Then
                assemblies.Add(assembly)
            End If
        Next

        Return assemblies
    End Function

    Private Shared Function GetLoadableTypes(assembly As Assembly) As IEnumerable(Of Type)
        Try
            ' If some types fail to load, the types that did load are still used instead of
            ' failing discovery.
            Return assembly.GetTypes()
        Catch exception As ReflectionTypeLoadException
            Return exception.Types.Where(Function(value) value IsNot Nothing)
        End Try
    End Function

    Private Shared Function IsDashboardDesignSurfaceType(type As Type) As Boolean
        ' Type.IsPublic is true only for top-level public types, so nested types never pass this
        ' check.
        If type Is Nothing OrElse Not type.IsPublic Then Return False

        Dim namespaceName = If(type.Namespace, "")
        Return namespaceName.StartsWith("DevExpress.DashboardCommon", StringComparison.Ordinal) _
            OrElse namespaceName.StartsWith("DevExpress.DashboardWin", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The first matching rule wins, so order decides overlapping names. For example,
    ''' `PieMapDashboardItem` contains `Pie`, which is tested before `Map`, and becomes
    ''' visualization.chart. `DashboardLayoutGroup` hits `Layout` before `Group`. Any type in a
    ''' DashboardWin namespace is designer.commands.
    ''' </summary>
    Private Shared Function ResolveCapabilityId(type As Type) As String
        Dim name = type.Name
        If If(type.Namespace, "").StartsWith("DevExpress.DashboardWin", StringComparison.Ordinal) Then Return "designer.commands"

        If name.IndexOf("Layout", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "dashboard.layout"
        If name.IndexOf("Tab", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Group", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "containers.tabs"
        If name.IndexOf("Interactivity", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Selection", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Drill", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "interactivity"
        If name.IndexOf("Format", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Color", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Appearance", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "formatting"
        If name.IndexOf("Filter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("ComboBox", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("ListBox", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("TreeView", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "filters"
        If name.IndexOf("Chart", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Pie", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Series", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Axis", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "visualization.chart"
        If name.IndexOf("Grid", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Pivot", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "visualization.table"
        If name.IndexOf("Card", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Gauge", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Delta", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "visualization.kpi"
        If name.IndexOf("Image", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "visualization.image"
        If name.IndexOf("Map", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Treemap", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Geo", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "visualization.map"
        ' Data-related names are tested last, so a name such as `ChartDataSource` has already
        ' matched `Chart` above.
        If name.IndexOf("Data", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Dimension", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Measure", StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf("Calculated", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "data.binding"

        ' Types matching no fragment fall back to the core family.
        Return "dashboard.core"
    End Function

    ''' <summary>
    ''' For each assembly, tries the XML file next to the assembly, then an install-folder path
    ''' built from the assembly's major and minor version. The first file that exists is used. Its
    ''' path is recorded in sourcePaths, which is the manifest's list, before parsing.
    ''' </summary>
    Private Shared Function LoadDocumentation(sourcePaths As List(Of String)) As Dictionary(Of String, String)
        Dim result = New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each assembly In ResolveDashboardAssemblies()
            Dim candidates = New List(Of String) From {Path.ChangeExtension(assembly.Location, ".xml")}
            Dim version = assembly.GetName().Version
            If version IsNot Nothing Then
                candidates.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), $"DevExpress {version.Major}.{version.Minor}", "Components", "Bin", "NetCore", $"{assembly.GetName().Name}.xml"))
            End If

            Dim sourcePath = candidates.FirstOrDefault(Function(value) File.Exists(value))
            If String.IsNullOrWhiteSpace(sourcePath) Then Continue For
            If Not sourcePaths.Contains(sourcePath, StringComparer.OrdinalIgnoreCase) Then sourcePaths.Add(sourcePath)

            Try
                ' A file that fails to load is skipped silently and stays listed as a source.
                ' Entries already read from earlier files are kept.
                Dim document = XDocument.Load(sourcePath, LoadOptions.None)
                For Each member In document.Descendants("member")
                    Dim id = If(member.Attribute("name")?.Value, "")
                    ' Across files the first entry for an id wins, and later duplicates are
                    ' ignored.
                    If Not String.IsNullOrWhiteSpace(id) AndAlso Not result.ContainsKey(id) Then
                        ' A Nothing separator splits on any whitespace. Together with
                        ' RemoveEmptyEntries and the join, `"  Gets or\n   sets the title. "`
                        ' becomes `"Gets or sets the title."`. XElement.Value keeps only text
                        ' content, so references written as empty elements drop out.
                        Dim summary = If(member.Element("summary")?.Value, "").Split(DirectCast(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)

                        Dim text = String.Join(" ", summary)
                        If Not String.IsNullOrWhiteSpace(text) Then result(id) = text
                    End If
                Next
            Catch
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' Missing ids give an empty string, never Nothing.
    ''' </summary>
    Private Shared Function ResolveDocumentation(documentation As Dictionary(Of String, String), id As String) As String
        Dim value As String = Nothing
        If documentation.TryGetValue(id, value) Then Return value
        Return ""
    End Function

    ''' <summary>
    ''' Builds a documentation-comment id. A method without parameters has no parentheses, and
    ''' otherwise the parameter type names are joined with commas, as in
    ''' `M:Ns.Type.Method(System.String,System.Int32)`.
    ''' </summary>
    Private Shared Function BuildMethodDocumentationId(type As Type, methodInfo As MethodInfo) As String
        If methodInfo.GetParameters().Length = 0 Then Return $"M:{GetDocumentationTypeName(type)}.{methodInfo.Name}"

        Dim parameters = methodInfo.GetParameters().[Select](Function(parameter) GetDocumentationTypeName(parameter.ParameterType))
        Return $"M:{GetDocumentationTypeName(type)}.{methodInfo.Name}({String.Join(",", parameters)})"
    End Function

    ''' <summary>
    ''' A null type maps to System.Object, and a type without a FullName, such as a generic
    ''' parameter, uses its Name. `+` becomes `.` to match the id style for nested types.
    ''' </summary>
    Private Shared Function GetDocumentationTypeName(valueType As Type) As String
        If valueType Is Nothing Then Return "System.Object"

        Return (If(valueType.FullName, valueType.Name)).Replace("+", ".")
    End Function

End Class
