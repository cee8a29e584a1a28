' Rebuilds an XtraReport from a saved layout and its live query DataSet, then applies a list of
' editing operations to it, rejecting anything outside the allowed properties, the name rules or
' the data schema. Build drives the flow: CloneReport strips serialized DataSet/DataTable objects
' from the XML and rebinds everything to the supplied data, ApplyOperation dispatches each
' operation, and requested band heights and group levels are applied and checked only after every
' operation has run. FindObject, AllBands and AllControls give every step one shared name lookup
' over bands, controls, calculated fields, styles and formatting rules. Option Compare Text makes
' plain = and Select Case string tests case-insensitive, while the HashSets and String.Equals
' calls stay ordinal.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI

Friend NotInheritable Class FinishedReportDesignerNativeBuilder
    ''' <summary>
    ''' Lists the four margin property names. SetProperties recognizes margins by their "Margin"
    ''' prefix and writes them to report.Margins instead of going through a property descriptor.
    ''' </summary>
    Friend Shared ReadOnly ReportMarginProperties As String() =
        New String() {"MarginLeft", "MarginRight", "MarginTop", "MarginBottom"}

    ''' <summary>
    ''' Ordinal, case-sensitive whitelist of dotted chart paths. ChartPresentationDescriptor returns
    ''' Nothing for any path not listed here, so a new presentation property must be added before it
    ''' can be set. Paths beginning with "Axis" are resolved from the chart's diagram, and all
    ''' others from the chart itself.
    ''' </summary>
    Friend Shared ReadOnly ChartPresentationProperties As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Legend.Visibility",
        "AxisX.Label.Angle",
        "AxisX.Label.TextPattern",
        "AxisY.Label.TextPattern",
        "AxisX.Label.ResolveOverlappingOptions.AllowHide",
        "AxisX.Label.ResolveOverlappingOptions.AllowRotate",
        "AxisX.DateTimeScaleOptions.MeasureUnit",
        "AxisX.DateTimeScaleOptions.GridAlignment",
        "AxisX.DateTimeScaleOptions.GridSpacing",
        "AxisX.DateTimeScaleOptions.AutoGrid",
        "AxisX.QualitativeScaleOptions.AutoGrid",
        "AxisX.QualitativeScaleOptions.GridSpacing",
        "Legend.AlignmentHorizontal",
        "Legend.AlignmentVertical",
        "Legend.Direction",
        "Legend.Font",
        "AxisX.Title.Text",
        "AxisX.Title.Visibility",
        "AxisY.Title.Text",
        "AxisY.Title.Visibility",
        "AxisX.Label.Font",
        "AxisY.Label.Font",
        "AxisY.WholeRange.AlwaysShowZeroLevel",
        "AxisX.GridLines.Visible",
        "AxisY.GridLines.Visible"
    }

    ''' <summary>
    ''' Ordinal whitelist checked by SetProperties and by set_expression before any descriptor
    ''' lookup, so "text" is rejected even though plain = comparisons elsewhere ignore case. Being
    ''' listed is necessary but not sufficient: the target type must still expose a writable
    ''' property with exactly this name.
    ''' </summary>
    Friend Shared ReadOnly AllowedProperties As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Text", "LeftF", "TopF", "WidthF", "HeightF", "Font", "ForeColor", "BackColor",
        "BorderColor", "BorderWidth", "Borders", "BorderDashStyle", "Padding",
        "TextAlignment", "TextFormatString", "XlsxFormatString", "Multiline", "CanGrow",
        "CanShrink", "WordWrap", "Visible", "KeepTogether", "StyleName", "OddStyleName",
        "EvenStyleName", "PageBreak", "RepeatEveryPage", "GroupUnion", "Level", "PrintAtBottom",
        "PrintOn", "ProcessDuplicatesMode", "RollPaper", "ProcessDuplicatesTarget", "PaperKind",
        "Landscape", "PageWidth", "PageHeight", "DisplayName", "ReportUnit", "MarginLeft",
        "MarginRight", "MarginTop", "MarginBottom", "FilterString", "DataMember", "FieldType",
        "Expression", "PageInfo", "StartPageNumber", "LineWidth", "LineDirection", "Sizing",
        "Angle", "Weight", "Running", "Func", "IgnoreNullValues", "TreatStringsAsNumerics",
        "ShowInLegend", "LegendTextPattern"
    }

    ''' <summary>
    ''' Returns a new report that the caller must dispose. If loading, binding or restoring fails,
    ''' the partly built report is disposed here before the exception propagates, so a failed clone
    ''' never escapes.
    ''' </summary>
    Friend Shared Function CloneReport(layout As Byte(), data As DataSet, Optional bindings As FinishedReportDesignerBoundData = Nothing) As XtraReport
        Dim report As New XtraReport()
        Try
            ' The layout is loaded only after its serialized DataSet/DataTable elements are
            ' removed, so the report carries none of the query data stored in the XML and sees
            ' only the DataSet passed in.
            Using layoutStream As New IO.MemoryStream(WithoutSerializedQueryData(layout), False)
                report.LoadLayoutFromXml(layoutStream, False)
            End Using

            BindData(report, data)
            ' Restore runs only when bound data was supplied. A Nothing bindings argument skips it
            ' and leaves the plain rebinding from BindData.
            bindings?.Restore(report)
            ' A render scope is attached only when at least one chart, at any band or panel depth,
            ' has a scripted point specification. Reports without such a chart skip this step.
            If AllControls(report).OfType(Of XRChart)().Any(Function(chart) FinishedReportDesignerChartPoints.ReadSpecification(chart) IsNot Nothing) Then
                FinishedReportDesignerChartRenderScope.ForReport(report)
            End If

            Return report
        Catch
            report.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Example: an element with Type="System.Data.DataSet, System.Data" and Ref="4" produces the id
    ''' "#Ref-4". Every DataSource="#Ref-4" attribute is dropped, and then the element itself is
    ''' dropped. Bare type names match through = (case-insensitive under Option Compare Text), and
    ''' assembly-qualified names match through an ordinal StartsWith.
    ''' </summary>
    Friend Shared Function WithoutSerializedQueryData(layout As Byte()) As Byte()
        Dim document As XDocument
        Using layoutStream As New IO.MemoryStream(layout, False)
            document = XDocument.Load(layoutStream)
        End Using

        Dim databaseElements = document.Descendants().
            Where(Function(element)
                      ' CStr on a missing XAttribute yields Nothing, so elements without a Type
                      ' attribute fall through the IsNot Nothing test and are kept.
                      Dim type = CStr(element.Attribute("Type"))
                      Return type IsNot Nothing AndAlso
                          (type = "System.Data.DataSet" OrElse
                           type.StartsWith("System.Data.DataSet,", StringComparison.Ordinal) OrElse
                           type = "System.Data.DataTable" OrElse
                           type.StartsWith("System.Data.DataTable,", StringComparison.Ordinal))
                  End Function).
            ToList()
        ' An element without a Ref attribute contributes the bare "#Ref-", which matches only a
        ' DataSource attribute with exactly that value.
        Dim referenceIds = New HashSet(Of String)(
            databaseElements.Select(Function(fieldElement) "#Ref-" & CStr(fieldElement.Attribute("Ref"))),
            StringComparer.Ordinal)
        ' Only attributes whose local name is DataSource are removed, and only when they point at
        ' one of the removed elements. Other attributes that name those ids stay in the document.
        Dim datasetReferences = document.Descendants().
            Attributes().
            Where(Function(attribute) attribute.Name.LocalName = "DataSource" AndAlso
                referenceIds.Contains(attribute.Value)).
            ToList()
        ' Both node lists were materialized with ToList before this point, so removing nodes
        ' cannot disturb the queries that found them.
        For Each staleReference In datasetReferences
            staleReference.Remove()
        Next

        For Each staleDataElement In databaseElements
            staleDataElement.Remove()
        Next

        ' Serializes the pruned document into a fresh array and leaves the input bytes unchanged.
        Using layoutStream As New IO.MemoryStream()
            document.Save(layoutStream)
            Return layoutStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Points the report, every calculated field, every DetailReportBand at any depth, and every
    ''' chart and its series at the same DataSet. Any source already assigned to these members is
    ''' overwritten, so all scopes share this one DataSet afterwards.
    ''' </summary>
    Friend Shared Sub BindData(report As XtraReport, data As DataSet)
        report.DataSource = data
        For Each field As CalculatedField In report.CalculatedFields
            field.DataSource = data
        Next

        For Each detail As DetailReportBand In AllBands(report).OfType(Of DetailReportBand)()
            detail.DataSource = data
        Next

        For Each control As XRControl In AllControls(report)
            ' The list is copied with ToList because bindings are removed and re-added inside the
            ' loop. Only bindings that have a data member but no data source are rebuilt against
            ' data, keeping their property name, member and format string. Bindings that already
            ' have a source are left as they are.
            For Each binding As XRBinding In control.DataBindings.Cast(Of XRBinding)().ToList()
                If binding.DataSource Is Nothing AndAlso Not String.IsNullOrWhiteSpace(binding.DataMember) Then
                    control.DataBindings.Remove(binding)
                    control.DataBindings.Add(New XRBinding(binding.PropertyName, data, binding.DataMember, binding.FormatString))
                End If
            Next

            If TypeOf control Is XRChart Then
                Dim chart = DirectCast(control, XRChart)
                chart.DataSource = data
                For Each series As Series In chart.Series
                    series.DataSource = data
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a new report that the caller owns, or throws. Any failure, including cancellation,
    ''' disposes the partly built report before propagating, so no half-edited report escapes.
    ''' </summary>
    Friend Shared Function Build(snapshot As FinishedReportDesignerSnapshot, contract As FinishedReportDesignerAssistantContract, cancellationToken As Threading.CancellationToken) As XtraReport
        If snapshot Is Nothing OrElse snapshot.Layout Is Nothing OrElse snapshot.Data Is Nothing Then
            Throw New InvalidOperationException("The report layout and query data are required.")
        End If

        Dim report = CloneReport(snapshot.Layout, snapshot.Data, snapshot.Bindings)
        Try
            ' Bands present before any operation runs. At the end, these let the build validate
            ' only the DetailReportBands that the operations created.
            Dim existingBands As New HashSet(Of Band)(AllBands(report))
            ' A "create" response starts from an empty band list. Calculated fields, styles,
            ' formatting rules and the data source loaded with the layout are kept.
            If String.Equals(contract.responseKind, "create", StringComparison.Ordinal) Then
                report.Bands.Clear()
            End If
            ' The data member falls back in order: the layout's own member, then the snapshot's,
            ' then the only table's name. Example: with an empty layout member, an empty snapshot
            ' member and one table "Sales", the result is "Sales". With two tables it stays empty.
            If String.IsNullOrWhiteSpace(report.DataMember) Then report.DataMember = snapshot.DataMember
            ' Select the one query table only when the report has no data member and its bound DataSet holds exactly one table.
            If String.IsNullOrWhiteSpace(report.DataMember) AndAlso report.DataSource IsNot Nothing AndAlso snapshot.Data.Tables.Count = 1 Then
                report.DataMember = snapshot.Data.Tables(0).TableName
            End If

            ' Level values requested on group bands are collected here by SetOperationProperties
            ' instead of being set at once, so operations can create group bands in any order. The
            ' final levels are assigned after all bands exist.
            Dim groupLevels As New Dictionary(Of Band, Integer)()
            ' Each requested band height is stored with the report Dpi at the time of the request.
            ' A later ReportUnit change alters Dpi, and the stored number then has to be rescaled.
            Dim requestedBandHeights As New Dictionary(Of Band, (Value As Single, Dpi As Single))()
            ' A null operations list is treated as empty. Cancellation is checked before each
            ' operation, outside the inner Try, so it propagates unwrapped to the outer Catch.
            For Each operation As FinishedReportDesignerOperation In If(contract.operations, New List(Of FinishedReportDesignerOperation)())
                cancellationToken.ThrowIfCancellationRequested()
                Try
                    ApplyOperation(report, operation, snapshot.Bindings, snapshot.Data, groupLevels)
                    ' Operation kinds are compared case-insensitively here. Only add_band and
                    ' set_properties record heights, and a later request for the same band
                    ' overwrites the earlier one in the dictionary.
                    If operation.operation = "add_band" OrElse operation.operation = "set_properties" Then
                        Dim band = TryCast(FindObject(report, operation.name), Band)
                        ' LastOrDefault makes the last HeightF within one operation win. A value
                        ' that is not an invariant-culture Single throws here and is wrapped like
                        ' any other operation failure.
                        Dim heightSetting = operation.properties?.LastOrDefault(Function(setting) setting IsNot Nothing AndAlso setting.name = "HeightF")
                        If band IsNot Nothing AndAlso heightSetting IsNot Nothing Then
                            requestedBandHeights(band) = (Single.Parse(heightSetting.value, CultureInfo.InvariantCulture), report.Dpi)
                        End If
                    End If
                Catch ex As Exception
                    ' Every operation failure is wrapped with the operation's kind and target
                    ' name, and the original exception is kept as InnerException. The outer Catch
                    ' then disposes the report.
                    Throw New InvalidOperationException($"Operation '{operation?.operation}' on '{operation?.name}': {ex.Message}", ex)
                End Try

            Next
            ' Bands still attached after all operations. Heights and levels recorded for bands
            ' that a later operation removed are silently dropped.
            Dim retainedBands As New HashSet(Of Band)(AllBands(report))
            For Each heightAssignment In requestedBandHeights.Where(Function(item) retainedBands.Contains(item.Key))
                ' Example: 50 was requested while Dpi was 100, and ReportUnit later changed so
                ' that Dpi is 254; 50 * 254 / 100 = 127. If Dpi never changed, the original value
                ' is reassigned as it was.
                Dim convertedHeight = CSng(heightAssignment.Value.Value * report.Dpi / heightAssignment.Value.Dpi)
                heightAssignment.Key.HeightF = convertedHeight
                ' HeightF is read back after the assignment. A difference above 0.001 means the
                ' band did not keep the requested height, and the build fails instead of returning
                ' a different layout.
                If Math.Abs(heightAssignment.Key.HeightF - convertedHeight) > 0.001F Then
                    Throw New InvalidOperationException($"Band '{heightAssignment.Key.Name}' could not retain requested HeightF {convertedHeight} (actual {heightAssignment.Key.HeightF}). Adjust its controls or requested height.")
                End If
            Next
            ' Levels are assigned in ascending order. Example: requests {G2: 1, G1: 0} set G1 to 0
            ' first and then G2 to 1.
            Dim levelAssignments = groupLevels.Where(Function(assignment) retainedBands.Contains(assignment.Key)).OrderBy(Function(assignment) assignment.Value).ToList()
            For Each assignment In levelAssignments
                ' Level is written through SetProperties with an invariant-culture string, the
                ' same path the descriptor-based read below uses.
                SetProperties(assignment.Key, {New FinishedReportDesignerProperty() With {.name = "Level", .value = assignment.Value.ToString(CultureInfo.InvariantCulture)}})
            Next

            ' Levels are checked in a separate pass after every assignment, so a value that
            ' changed during a later assignment is caught as well.
            For Each assignment In levelAssignments
                Dim actualLevel = CInt(TypeDescriptor.GetProperties(assignment.Key).Item("Level").GetValue(assignment.Key))
                If actualLevel <> assignment.Value Then
                    Throw New InvalidOperationException($"Group band '{assignment.Key.Name}' could not retain requested Level {assignment.Value} (actual {actualLevel}). Specify valid final group levels after creating the necessary bands.")
                End If
            Next

            ' Only DetailReportBands created by this build are validated. Ones loaded with the
            ' layout are left alone even if they repeat their parent's source.
            For Each detail In AllBands(report).OfType(Of DetailReportBand)().Where(Function(band) Not existingBands.Contains(band))
                ValidateNewDetailScope(report, detail)
            Next
            ' The root member must end equal to the snapshot's, compared case-insensitively under
            ' Option Compare Text. Any operation that changed the report's DataMember therefore
            ' fails the whole build. When the snapshot has no member, any result is accepted.
            If Not String.IsNullOrWhiteSpace(snapshot.DataMember) AndAlso
               report.DataMember <> snapshot.DataMember Then
                Throw New InvalidOperationException($"Preserve the current root report data member '{snapshot.DataMember}' (candidate: '{report.DataMember}'). Use available detail sections, or select a different dataset through the existing Finished Reports workflow.")
            End If

            Return report
        Catch
            report.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Applies one operation to the report in place. Nothing is rolled back if the operation fails
    ''' partway; Build discards the whole report instead. Every newly created component is named and
    ''' attached before its properties are set, so properties such as LeftF or HeightF act on a
    ''' component that is already in place.
    ''' </summary>
    Private Shared Sub ApplyOperation(report As XtraReport,
                                      operation As FinishedReportDesignerOperation,
                                      bindings As FinishedReportDesignerBoundData,
                                      availableData As DataSet,
                                      groupLevels As Dictionary(Of Band, Integer))
        If operation Is Nothing Then Throw New InvalidOperationException("A report operation cannot be null.")
        Select Case operation.operation
            ' Restoring needs a name that is new in this report and that is also a key of
            ' bindings.Subreports. The subreport's own layout and data are cloned into a separate
            ' report instance, which becomes its ReportSource.
            Case "restore_subreport"
                EnsureNewName(report, operation.name)
                Dim subreportBinding As FinishedReportDesignerBoundSubreport = Nothing
                If bindings Is Nothing OrElse Not bindings.Subreports.TryGetValue(operation.name, subreportBinding) Then
                    Throw New InvalidOperationException("Only an already bound subreport can be restored, using its exact existing component name so VDM's saved link remains valid.")
                End If
                Dim restoredParent = TryCast(FindObject(report, operation.parentName), XRControl)
                If restoredParent Is Nothing OrElse (Not TypeOf restoredParent Is Band AndAlso Not TypeOf restoredParent Is XRPanel) Then
                    Throw New InvalidOperationException("A restored subreport requires a named band or panel.")
                End If
                Dim restoredReport = CloneReport(subreportBinding.Layout, subreportBinding.Data, subreportBinding.Bindings)
                Dim restored As New XRSubreport() With {.Name = operation.name}
                restored.ReportSource = restoredReport
                restoredParent.Controls.Add(restored)
                SetProperties(restored, operation.properties)

            Case "set_properties"
                ' set_properties goes through SetOperationProperties, so a Level requested on a
                ' group band is deferred into groupLevels rather than set now.
                SetOperationProperties(FindObject(report, operation.name), operation.properties, groupLevels)

            Case "set_export_options"
                FinishedReportDesignerExportReview.SetOptions(report, operation.exportProperties)

            Case "set_report_scripts"
                FinishedReportDesignerScripts.SetScripts(report, operation)

            ' A SubBand needs a printable parent band, meaning any band except a DetailReportBand.
            ' Other bands go to the root when the parent name is empty, "report" or the report's
            ' own name, and otherwise into an existing DetailReportBand.
            Case "add_band"
                EnsureNewName(report, operation.name)
                Dim band As Band = CreateBand(operation.nativeType)
                band.Name = operation.name
                If TypeOf band Is SubBand Then
                    Dim parent = TryCast(FindObject(report, operation.parentName), Band)
                    If parent Is Nothing OrElse TypeOf parent Is DetailReportBand Then
                        Throw New InvalidOperationException("A SubBand requires a printable band parent.")
                    End If
                    parent.SubBands.Add(DirectCast(band, SubBand))
                ElseIf String.IsNullOrWhiteSpace(operation.parentName) OrElse
                       operation.parentName = "report" OrElse
                       operation.parentName = report.Name Then
                    report.Bands.Add(band)
                Else
                    Dim parent = TryCast(FindObject(report, operation.parentName), DetailReportBand)
                    If parent Is Nothing Then
                        Throw New InvalidOperationException("Nested bands require an existing DetailReportBand parent.")
                    End If
                    parent.Bands.Add(band)
                End If
                ' A new DetailReportBand gets the report's source, or the supplied DataSet when
                ' the report has none, plus a data member that must resolve in that source, such
                ' as "Orders" or the relation path "Orders.OrderLines". An empty dataMember throws
                ' here.
                If TypeOf band Is DetailReportBand Then
                    DirectCast(band, DetailReportBand).DataSource = If(report.DataSource, availableData)
                    DirectCast(band, DetailReportBand).DataMember = RequireDataMember(report, operation.dataMember, DirectCast(band, DetailReportBand).DataSource)
                End If

                SetOperationProperties(band, operation.properties, groupLevels)

                ' The scope is checked right after the band's properties are set, and checked
                ' again at the end of Build for every new detail band.
                If TypeOf band Is DetailReportBand Then
                    ValidateNewDetailScope(report, DirectCast(band, DetailReportBand))
                End If

            Case "add_control", "add_table"
                EnsureNewName(report, operation.name)
                ' add_table ignores nativeType and always creates an XRTable. Because BuildTable
                ' runs for any XRTable, add_control with nativeType "XRTable" also needs rows, and
                ' a table without rows fails either way.
                Dim control As XRControl = If(operation.operation = "add_table", CType(New XRTable(), XRControl), CreateControl(operation.nativeType))
                control.Name = operation.name
                Dim parent = TryCast(FindObject(report, operation.parentName), XRControl)
                If parent Is Nothing OrElse (Not TypeOf parent Is Band AndAlso Not TypeOf parent Is XRPanel) Then
                    Throw New InvalidOperationException("A control must belong to a named band or panel.")
                End If
                ' The control joins its parent before its properties and table rows are applied.
                ' Bands and panels are the only accepted parents.
                parent.Controls.Add(control)
                SetProperties(control, operation.properties)

                If TypeOf control Is XRTable Then BuildTable(report, CType(control, XRTable), operation.rows)

            Case "set_expression"
                Dim target = TryCast(FindObject(report, operation.name), XRControl)
                If target Is Nothing Then Throw New InvalidOperationException("An expression requires a control.")
                Dim descriptor = TypeDescriptor.GetProperties(target).Find(operation.propertyName, False)
                If Not AllowedProperties.Contains(operation.propertyName) OrElse descriptor Is Nothing OrElse descriptor.IsReadOnly Then
                    Throw New InvalidOperationException("The expression target property is unavailable on this component.")
                End If

                If operation.eventName <> "BeforePrint" AndAlso operation.eventName <> "PrintOnPage" Then
                    Throw New InvalidOperationException("Expression event must be BeforePrint or PrintOnPage.")
                End If

                ' Parse only validates the syntax. A malformed expression throws before any
                ' existing binding is removed, so a bad request leaves the control's current
                ' expressions intact.
                CriteriaOperator.Parse(operation.expression)
                ' Copied with ToArray because bindings are removed during enumeration. Afterwards
                ' the control holds at most one binding per property and event pair.
                For Each existing In target.ExpressionBindings.Where(Function(item) item.PropertyName = operation.propertyName AndAlso item.EventName = operation.eventName).ToArray()
                    target.ExpressionBindings.Remove(existing)
                Next
                target.ExpressionBindings.Add(New ExpressionBinding(operation.eventName, operation.propertyName, operation.expression))

            Case "set_grouping"
                ' The group's fields are replaced entirely. Each name is resolved against the
                ' nearest detail scope's member and source, so "Orders.Region" becomes "Region"
                ' when the Orders table has no column named "Orders.Region".
                Dim group = TryCast(FindObject(report, operation.name), GroupHeaderBand)
                If group Is Nothing Then Throw New InvalidOperationException("Grouping requires a GroupHeaderBand.")
                group.GroupFields.Clear()
                For Each field In operation.fields
                    Dim normalizedField = NormalizeFieldName(report, DataMemberFor(group, report), field.fieldName, DataSourceFor(group, report))
                    group.GroupFields.Add(New GroupField(normalizedField, ParseEnum(Of XRColumnSortOrder)(field.sortOrder)))
                Next

            Case "set_sorting"
                ' Works like set_grouping, but replaces the DetailBand's SortFields, using the
                ' same field normalization and strict sort-order parsing.
                Dim detail = TryCast(FindObject(report, operation.name), DetailBand)
                If detail Is Nothing Then Throw New InvalidOperationException("Sorting requires a DetailBand.")
                detail.SortFields.Clear()
                For Each field In operation.fields
                    Dim normalizedField = NormalizeFieldName(report, DataMemberFor(detail, report), field.fieldName, DataSourceFor(detail, report))
                    detail.SortFields.Add(New GroupField(normalizedField, ParseEnum(Of XRColumnSortOrder)(field.sortOrder)))
                Next

            Case "set_summary"
                ' XRTableCell derives from XRLabel, so table cells pass this cast. The properties
                ' are applied to the label's Summary object under the same whitelist.
                Dim label = TryCast(FindObject(report, operation.name), XRLabel)
                If label Is Nothing Then Throw New InvalidOperationException("A summary requires an XRLabel or XRTableCell.")
                SetProperties(label.Summary, operation.properties)

            ' The calculated field's member defaults to the report's own member and must resolve
            ' in the report's source or in the supplied DataSet.
            Case "add_calculated_field"
                EnsureNewName(report, operation.name)
                CriteriaOperator.Parse(operation.expression)
                Dim field As New CalculatedField() With {
                    .Name = operation.name, .Expression = operation.expression, .DataSource = If(report.DataSource, availableData),
                    .DataMember = RequireDataMember(report, If(String.IsNullOrWhiteSpace(operation.dataMember), report.DataMember, operation.dataMember), If(report.DataSource, availableData))}
                report.CalculatedFields.Add(field)
                SetProperties(field, operation.properties)

            Case "add_style"
                EnsureNewName(report, operation.name)
                ' The style's properties are set before it joins the StyleSheet, so a failing
                ' property leaves the sheet unchanged.
                Dim style As New XRControlStyle() With {.Name = operation.name}
                SetProperties(style, operation.properties)
                report.StyleSheet.Add(style)

            Case "add_formatting_rule"
                EnsureNewName(report, operation.name)
                CriteriaOperator.Parse(operation.expression)
                ' The rule is added to the FormattingRuleSheet before its target is looked up. A
                ' missing target fails the operation after the rule is already registered, and
                ' Build then discards the report. Bands also count as targets, since they are
                ' XRControls.
                Dim rule As New FormattingRule() With {.Name = operation.name, .Condition = operation.expression, .DataSource = If(report.DataSource, availableData),
                    .DataMember = RequireDataMember(report, If(String.IsNullOrWhiteSpace(operation.dataMember), report.DataMember, operation.dataMember), If(report.DataSource, availableData))}
                SetProperties(rule.Formatting, operation.properties)
                report.FormattingRuleSheet.Add(rule)
                Dim target = TryCast(FindObject(report, operation.parentName), XRControl)
                If target Is Nothing Then Throw New InvalidOperationException("A formatting rule must target a named control or band.")
                target.FormattingRules.Add(rule)

            Case "set_chart_series"
                ConfigureChart(report, operation, availableData)

            Case "set_chart_presentation"
                Dim chart = TryCast(FindObject(report, operation.name), XRChart)
                If chart Is Nothing Then Throw New InvalidOperationException("Chart presentation requires an existing XRChart.")
                ' Presentation changes may not touch bindings. Any series, chart parameter or data
                ' member in the operation is rejected and has to go through set_chart_series.
                If operation.series.Count > 0 OrElse operation.chartParameters.Count > 0 OrElse Not String.IsNullOrWhiteSpace(operation.dataMember) Then
                    Throw New InvalidOperationException("Use set_chart_series to change chart bindings or series. set_chart_presentation changes only chartProperties and named seriesProperties.")
                End If
                SetChartPresentation(chart, operation)

            Case "set_image"
                Dim picture = TryCast(FindObject(report, operation.name), XRPictureBox)
                If picture Is Nothing OrElse operation.ImageBytes Is Nothing OrElse operation.ImageBytes.Length = 0 Then
                    Throw New InvalidOperationException("An image operation needs an XRPictureBox and an uploaded raster image.")
                End If
                Using imageStream As New IO.MemoryStream(operation.ImageBytes, False)
                    Using source As Image = Image.FromStream(imageStream)
                        ' The pixel count is multiplied as Long so that huge images do not
                        ' overflow Int32 (50,000 × 50,000 = 2.5 billion). The limit is inclusive:
                        ' 8,000 × 5,000 = 40,000,000 still passes.
                        If CLng(source.Width) * source.Height > 40000000L Then Throw New InvalidOperationException("An uploaded report image is too large.")
                        ' new Bitmap copies the decoded pixels, so the picture does not depend on
                        ' the stream or on the source image that the Using blocks dispose.
                        picture.ImageSource = New DevExpress.XtraPrinting.Drawing.ImageSource(New Bitmap(source))
                    End Using
                End Using

            Case "move_control"
                Dim control = TryCast(FindObject(report, operation.name), XRControl)
                Dim parent = TryCast(FindObject(report, operation.parentName), XRControl)
                ' Bands, table rows and table cells cannot be moved. The target parent must be a
                ' band or a panel.
                If control Is Nothing OrElse TypeOf control Is Band OrElse TypeOf control Is XRTableRow OrElse
                   TypeOf control Is XRTableCell OrElse parent Is Nothing OrElse
                   (Not TypeOf parent Is Band AndAlso Not TypeOf parent Is XRPanel) Then
                    Throw New InvalidOperationException("Move requires a control and a band/panel parent.")
                End If

                ' Rejects cycles, for example moving a panel into a label that sits inside that
                ' same panel.
                If ReferenceEquals(control, parent) OrElse Descendants(control).Any(Function(item) ReferenceEquals(item, parent)) Then
                    Throw New InvalidOperationException("A control cannot be moved into itself or its descendants.")
                End If
                ' The control is detached before it is re-added. The properties applied
                ' afterwards, such as LeftF and TopF, then apply within the new parent.
                control.Parent.Controls.Remove(control)
                parent.Controls.Add(control)
                SetProperties(control, operation.properties)

            Case "remove"
                Dim target = FindObject(report, operation.name)
                ' Table rows and cells can only disappear with their whole table. Bands are
                ' removed from whichever collection holds them: a parent band's SubBands, a
                ' DetailReportBand's Bands, or the root Bands.
                If TypeOf target Is XRTableCell OrElse TypeOf target Is XRTableRow Then
                    Throw New InvalidOperationException("Remove the containing table before rebuilding its row structure.")
                ElseIf TypeOf target Is Band Then
                    Dim band = DirectCast(target, Band)
                    If TypeOf band Is SubBand AndAlso TypeOf band.Parent Is Band Then
                        DirectCast(band.Parent, Band).SubBands.Remove(DirectCast(band, SubBand))
                    ElseIf TypeOf band.Parent Is DetailReportBand Then
                        DirectCast(band.Parent, DetailReportBand).Bands.Remove(band)
                    Else
                        report.Bands.Remove(band)
                    End If
                ElseIf TypeOf target Is XRControl Then
                    Dim control = DirectCast(target, XRControl)
                    control.Parent.Controls.Remove(control)
                ElseIf TypeOf target Is CalculatedField Then
                    report.CalculatedFields.Remove(DirectCast(target, CalculatedField))
                ElseIf TypeOf target Is XRControlStyle Then
                    report.StyleSheet.Remove(DirectCast(target, XRControlStyle))
                ElseIf TypeOf target Is FormattingRule Then
                    Dim rule = DirectCast(target, FormattingRule)
                    ' The rule is detached from every control and every band before it leaves the
                    ' sheet, so nothing in the report keeps pointing at a rule that is no longer
                    ' registered.
                    For Each owner In AllControls(report).Concat(AllBands(report).Cast(Of XRControl)())
                        owner.FormattingRules.Remove(rule)
                    Next

                    report.FormattingRuleSheet.Remove(rule)
                Else
                    Throw New InvalidOperationException("This report object cannot be removed.")
                End If

            ' Under Option Compare Text the Select Case ignores case, so "Add_Band" runs add_band.
            ' Anything unmatched ends here.
            Case Else
                Throw New InvalidOperationException($"Unsupported report operation '{operation.operation}'.")
        End Select
    End Sub

    ''' <summary>
    ''' Rejects a detail band that uses the same source object and the same member as its parent,
    ''' whether that parent is the report or an enclosing DetailReportBand. Example: a report bound
    ''' to ds/"Orders" rejects a new detail band with ds/"Orders" and accepts one with
    ''' ds/"Orders.OrderLines". Nothing is checked when the parent has no source or no member.
    ''' </summary>
    Private Shared Sub ValidateNewDetailScope(report As XtraReport, section As DetailReportBand)
        Dim parentReport = TryCast(section.Parent, XtraReportBase)
        If parentReport IsNot Nothing AndAlso parentReport.DataSource IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(parentReport.DataMember) AndAlso
           ReferenceEquals(section.DataSource, parentReport.DataSource) AndAlso
           section.DataMember = parentReport.DataMember Then
            Throw New InvalidOperationException($"Detail section '{section.Name}' repeats the entire '{section.DataMember}' source for every parent row. This source is already bound to its parent. Place the grouping, detail, and summary bands directly in that parent scope. Preserve the existing root binding; use a DetailReportBand only for another assigned member or an existing related-detail path.")
        End If
    End Sub

    ''' <summary>
    ''' Maps a native type name to a new band. Matching ignores case, so "detailband" also works.
    ''' Unknown names throw.
    ''' </summary>
    Private Shared Function CreateBand(nativeType As String) As Band
        Select Case nativeType
            Case "TopMarginBand" : Return New TopMarginBand()
            Case "BottomMarginBand" : Return New BottomMarginBand()
            Case "ReportHeaderBand" : Return New ReportHeaderBand()
            Case "ReportFooterBand" : Return New ReportFooterBand()
            Case "PageHeaderBand" : Return New PageHeaderBand()
            Case "PageFooterBand" : Return New PageFooterBand()
            Case "DetailBand" : Return New DetailBand()
            Case "GroupHeaderBand" : Return New GroupHeaderBand()
            Case "GroupFooterBand" : Return New GroupFooterBand()
            Case "DetailReportBand" : Return New DetailReportBand()
            Case "SubBand" : Return New SubBand()
            Case Else : Throw New InvalidOperationException($"Unsupported native band '{nativeType}'.")
        End Select
    End Function

    ''' <summary>
    ''' Only these seven control types can be created. Unknown names throw, and the match ignores
    ''' case.
    ''' </summary>
    Private Shared Function CreateControl(nativeType As String) As XRControl
        Select Case nativeType
            Case "XRLabel" : Return New XRLabel()
            Case "XRTable" : Return New XRTable()
            Case "XRPanel" : Return New XRPanel()
            Case "XRLine" : Return New XRLine()
            Case "XRPictureBox" : Return New XRPictureBox()
            Case "XRPageInfo" : Return New XRPageInfo()
            Case "XRChart" : Return New XRChart()
            Case Else : Throw New InvalidOperationException($"Unsupported native control '{nativeType}'.")
        End Select
    End Function

    ''' <summary>
    ''' Example: a GroupHeaderBand receiving Level "2" and HeightF "30" records 2 in groupLevels and
    ''' sets only HeightF now. Negative levels throw, and a non-integer level throws a
    ''' FormatException. The "Level" test here ignores case, so "level" is deferred for group bands
    ''' instead of failing the ordinal whitelist. Non-group targets get every property directly.
    ''' </summary>
    Private Shared Sub SetOperationProperties(target As Object, properties As IEnumerable(Of FinishedReportDesignerProperty), groupLevels As Dictionary(Of Band, Integer))
        Dim safeProperties = If(properties, Enumerable.Empty(Of FinishedReportDesignerProperty)())
        If TypeOf target Is GroupHeaderBand OrElse TypeOf target Is GroupFooterBand Then
            For Each level In safeProperties.Where(Function(item) item IsNot Nothing AndAlso item.name = "Level")
                Dim parsedLevel = Integer.Parse(level.value, CultureInfo.InvariantCulture)
                If parsedLevel < 0 Then Throw New InvalidOperationException("Group levels cannot be negative.")
                groupLevels(DirectCast(target, Band)) = parsedLevel
            Next

            SetProperties(target, safeProperties.Where(Function(item) item Is Nothing OrElse item.name <> "Level"))
        Else
            SetProperties(target, properties)
        End If
    End Sub

    Private Shared Sub BuildTable(report As XtraReport, table As XRTable, rows As IEnumerable(Of FinishedReportDesignerTableRow))
        ' All row and cell additions are wrapped in BeginInit/EndInit. Finally guarantees EndInit
        ' even when a row or cell fails validation.
        table.BeginInit()
        Try
            For Each rowDefinition In If(rows, Enumerable.Empty(Of FinishedReportDesignerTableRow)())
                ' Each row and cell name is checked against the whole report, which already
                ' contains this table, so it cannot reuse the table's own name or that of any
                ' other existing component.
                EnsureNewName(report, rowDefinition.name)
                ' NaN slips past the <= 0 test because every comparison with NaN is false, so the
                ' finiteness check is what rejects NaN as well as infinity.
                If rowDefinition.height <= 0 OrElse Not Net48.IsFinite(rowDefinition.height) Then
                    Throw New InvalidOperationException("Table row height must be positive and finite.")
                End If

                Dim row = New XRTableRow() With {.Name = rowDefinition.name, .HeightF = rowDefinition.height}
                table.Rows.Add(row)
                For Each cellDefinition In rowDefinition.cells
                    EnsureNewName(report, cellDefinition.name)
                    If cellDefinition.weight <= 0 OrElse Not Net48.IsFinite(cellDefinition.weight) Then
                        Throw New InvalidOperationException("Table cell weight must be positive and finite.")
                    End If

                    Dim cell = New XRTableCell() With {.Name = cellDefinition.name, .Text = cellDefinition.text, .Weight = cellDefinition.weight}
                    row.Cells.Add(cell)
                    SetProperties(cell, cellDefinition.properties)
                    ' A cell expression is checked with Parse and then bound to Text on
                    ' BeforePrint. It is added after the static Text, which stays as set.
                    If Not String.IsNullOrWhiteSpace(cellDefinition.expression) Then
                        CriteriaOperator.Parse(cellDefinition.expression)
                        cell.ExpressionBindings.Add(New ExpressionBinding("BeforePrint", "Text", cellDefinition.expression))
                    End If
                Next

                ' The empty-row check comes after the cell loop, so a row listing no cells fails
                ' after it has already been added to the table.
                If row.Cells.Count = 0 Then Throw New InvalidOperationException("A table row requires cells.")
            Next

        Finally
            table.EndInit()
        End Try

        ' Checked after EndInit. A null or empty rows list leaves the table empty and therefore
        ' throws.
        If table.Rows.Count = 0 Then Throw New InvalidOperationException("A table requires rows.")
    End Sub

    Private Shared Sub ConfigureChart(report As XtraReport, operation As FinishedReportDesignerOperation, availableData As DataSet)
        Dim chart = TryCast(FindObject(report, operation.name), XRChart)
        If chart Is Nothing Then Throw New InvalidOperationException("Chart series require an XRChart.")
        If operation.chartRendering <> "native" AndAlso operation.chartRendering <> "scripted_points" Then
            Throw New InvalidOperationException("Choose native or scripted_points chart rendering.")
        End If

        Dim ownerBand = TryCast(chart.Parent, Band)
        ' The chart's parent must be a band directly under the report and not a SubBand. Charts in
        ' panels, SubBands or DetailReportBands are rejected.
        If ownerBand Is Nothing OrElse TypeOf ownerBand Is SubBand OrElse Not ReferenceEquals(ownerBand.Parent, report) Then
            Throw New InvalidOperationException("Place newly configured charts directly in a main report band, such as ReportHeaderBand or ReportFooterBand. The unchanged VDM data-refresh path must be able to reach the chart; SubBand, panel, and nested chart placement is unavailable for this operation.")
        End If
        ' Applies only to one specific assembly version of the chart library. That version rejects
        ' the combination of a group-footer chart, field-bound chart parameters, native rendering
        ' and a per-series date/time measure unit.
        Dim activeVersion = GetType(XRChart).Assembly.GetName().Version
        If activeVersion.Major = 25 AndAlso activeVersion.Minor = 2 AndAlso activeVersion.Build = 3 AndAlso TypeOf ownerBand Is GroupFooterBand AndAlso
           operation.chartParameters.Any(Function(parameter) Not String.IsNullOrWhiteSpace(parameter.fieldName)) AndAlso operation.chartRendering = "native" AndAlso
           operation.series.Any(Function(definition) Not String.IsNullOrWhiteSpace(definition.dateTimeMeasureUnit)) Then
            Throw New InvalidOperationException("Explicit per-series native date/time grain in a current-row-scoped group footer triggered repeated grouped report traversal on installed DevExpress 25.2.3. For QuaneVo, use a native report calculated argument expressing the same requested grain with native summaries/filters, an appropriate main band, or self-contained native report scripts. The legacy scripted_points bridge requires the desktop BRATAREX runtime. Axis display aggregation is not an independently verified replacement for per-series calculations; no query or binding changes are required.")
        End If

        ' The source is the report's own data source, or the supplied DataSet when the report has
        ' none. The member defaults to the report's and must resolve in that source.
        Dim source = If(report.DataSource, availableData)
        Dim tableName = RequireDataMember(report, If(String.IsNullOrWhiteSpace(operation.dataMember), report.DataMember, operation.dataMember), source)
        chart.DataSource = source
        chart.DataMember = tableName
        ' Existing chart parameters are kept when none are supplied. Any supplied list replaces
        ' all of them.
        If operation.chartParameters.Count > 0 Then
            chart.Parameters.Clear()
            Dim parameterNames = New HashSet(Of String)(StringComparer.Ordinal)
            For Each parameter In operation.chartParameters
                ' Names must be ASCII identifiers that are unique within the chart, enforced by
                ' HashSet.Add returning False. "_p1" passes, "1p" fails, and a second "p" fails.
                If String.IsNullOrWhiteSpace(parameter.name) OrElse Not Regex.IsMatch(parameter.name, "^[A-Za-z_][A-Za-z0-9_]*$") OrElse
                   Not parameterNames.Add(parameter.name) Then
                    Throw New InvalidOperationException("Chart parameter names must be valid unique identifiers within the chart.")
                End If
                ' Exactly one binding source is allowed. Both values empty, or both filled, give
                ' equal IsNullOrWhiteSpace results and throw.
                If String.IsNullOrWhiteSpace(parameter.fieldName) = String.IsNullOrWhiteSpace(parameter.reportParameterName) Then
                    Throw New InvalidOperationException("A chart parameter must bind either one current data field or one existing report parameter.")
                End If
                If Not String.IsNullOrWhiteSpace(parameter.fieldName) Then
                    Dim normalizedField = NormalizeFieldName(report, tableName, parameter.fieldName, source)
                    ' A field parameter is bound to "table.field", for example "Orders.Total",
                    ' after any table prefix has been normalized away.
                    chart.Parameters.Add(New XRControlParameter(parameter.name, Nothing, tableName & "." & normalizedField))
                Else
                    Dim reportParameter = report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().FirstOrDefault(Function(item) item.Name = parameter.reportParameterName)
                    If reportParameter Is Nothing Then Throw New InvalidOperationException($"Report parameter '{parameter.reportParameterName}' is unavailable for chart '{chart.Name}'.")
                    chart.Parameters.Add(New XRControlParameter(parameter.name, reportParameter))
                End If
            Next
        End If

        ' Series are always cleared and rebuilt. An empty series list therefore leaves no series,
        ' and the count check below throws.
        chart.Series.Clear()
        For Each definition In operation.series
            Dim argumentField = NormalizeFieldName(report, tableName, definition.argumentField, source)
            Dim valueFields = definition.valueFields.Select(Function(field) NormalizeFieldName(report, tableName, field, source)).ToArray()
            For Each valueField In valueFields
                ' A calculated value field with FieldType None is rejected. Only calculated fields
                ' of this same table are considered; plain columns pass.
                Dim calculatedValueField = report.CalculatedFields.Cast(Of CalculatedField)().FirstOrDefault(Function(field) field.Name = valueField AndAlso field.DataMember = tableName)
                If calculatedValueField IsNot Nothing AndAlso calculatedValueField.FieldType = DevExpress.XtraReports.UI.FieldType.None Then
                    Throw New InvalidOperationException($"Calculated chart value field '{valueField}' has no declared FieldType. Set its native FieldType explicitly before configuring the series (for example Int32 for a count indicator or Decimal/Double for a numeric measure). Report labels can evaluate an untyped expression, but chart summaries need the value type metadata. Choose the type from the supplied expression and live schema.")
                End If
            Next

            Dim series As New Series(definition.name, ParseEnum(Of DevExpress.XtraCharts.ViewType)(definition.viewType)) With {.DataSource = source}
            series.ArgumentDataMember = argumentField
            series.ValueDataMembers.AddRange(valueFields)
            If Not String.IsNullOrWhiteSpace(definition.filterExpression) Then
                ' Validate the fields and chart parameters that the filter refers to.
                Dim filter = CriteriaOperator.Parse(definition.filterExpression)
                ' Names in the filter are only validated here. "Parameters.x" must be one of this
                ' chart's parameters, and any other name must be a field of the table. The filter
                ' string is stored exactly as written.
                For Each referencedName In FinishedReportDesignerValidator.ReferencedProperties(filter, New HashSet(Of CriteriaOperator)())
                    If referencedName.StartsWith("Parameters.", StringComparison.Ordinal) Then
                        Dim parameterName = referencedName.Substring("Parameters.".Length)
                        If Not chart.Parameters.Cast(Of XRControlParameter)().Any(Function(item) item.Name = parameterName) Then Throw New InvalidOperationException($"Chart filter parameter '{parameterName}' is unavailable in '{chart.Name}'.")
                    Else
                        NormalizeFieldName(report, tableName, referencedName, source)
                    End If
                Next
                series.FilterString = definition.filterExpression
            End If
            ' The summary function is set only for native rendering, and it is applied to all four
            ' scale types so that it holds whatever type the argument has.
            If Not String.IsNullOrWhiteSpace(definition.summaryFunction) AndAlso
               operation.chartRendering = "native" Then
                series.QualitativeSummaryOptions.SummaryFunction = definition.summaryFunction
                series.NumericSummaryOptions.SummaryFunction = definition.summaryFunction
                series.DateTimeSummaryOptions.SummaryFunction = definition.summaryFunction
                series.TimeSpanSummaryOptions.SummaryFunction = definition.summaryFunction
            End If
            If Not String.IsNullOrWhiteSpace(definition.dateTimeMeasureUnit) Then
                If definition.dateTimeMeasureUnitMultiplier <= 0 Then Throw New InvalidOperationException("A chart's date/time summary multiplier must be positive.")
                ' Turning off the axis measure unit makes the series summarize by its own unit and
                ' positive multiplier.
                series.DateTimeSummaryOptions.UseAxisMeasureUnit = False
                series.DateTimeSummaryOptions.MeasureUnit = ParseEnum(Of DevExpress.XtraCharts.DateTimeMeasureUnit)(definition.dateTimeMeasureUnit)
                series.DateTimeSummaryOptions.MeasureUnitMultiplier = definition.dateTimeMeasureUnitMultiplier
            End If
            If Not String.IsNullOrWhiteSpace(definition.labelsVisibility) Then
                series.LabelsVisibility = ParseEnum(Of DevExpress.Utils.DefaultBoolean)(definition.labelsVisibility)
            End If
            If Not String.IsNullOrWhiteSpace(definition.pointSortOrder) Then
                series.SeriesPointsSorting = ParseEnum(Of DevExpress.XtraCharts.SortingMode)(definition.pointSortOrder)
            End If
            If Not String.IsNullOrWhiteSpace(definition.pointSortKey) Then
                series.SeriesPointsSortingKey = ParseEnum(Of DevExpress.XtraCharts.SeriesPointKey)(definition.pointSortKey)
            End If
            ' Order matters here: each series is styled and then added, and only after all series
            ' exist are the chart presentation and the point configuration applied.
            FinishedReportDesignerCapabilities.StyleSeries(series, definition)

            chart.Series.Add(series)
        Next

        ' A chart with no series after the rebuild is rejected.
        If chart.Series.Count = 0 Then Throw New InvalidOperationException("A chart requires at least one series.")
        SetChartPresentation(chart, operation)

        FinishedReportDesignerChartPoints.Configure(report, chart, operation)
    End Sub

    Private Shared Sub SetChartPresentation(chart As XRChart, operation As FinishedReportDesignerOperation)
        ' FirstOrDefault is used, so if a path appears twice only the first entry drives these
        ' presets, while the loop below writes both entries.
        Dim unit = operation.chartProperties.FirstOrDefault(Function(value) value.name = "AxisX.DateTimeScaleOptions.MeasureUnit")
        Dim gridAlignment = operation.chartProperties.FirstOrDefault(Function(value) value.name = "AxisX.DateTimeScaleOptions.GridAlignment")
        ' Switches the X axis to manual scale mode whenever a measure unit is requested, before
        ' the loop writes MeasureUnit. Only XY diagrams are touched here.
        If unit IsNot Nothing AndAlso TypeOf chart.Diagram Is XYDiagram Then
            DirectCast(chart.Diagram, XYDiagram).AxisX.DateTimeScaleOptions.ScaleMode = DevExpress.XtraCharts.ScaleMode.Manual
        End If
        ' Presets GridAlignment to Year when both a unit and an alignment are requested. The loop
        ' then writes the requested alignment after MeasureUnit.
        If unit IsNot Nothing AndAlso gridAlignment IsNot Nothing AndAlso TypeOf chart.Diagram Is XYDiagram Then
            DirectCast(chart.Diagram, XYDiagram).AxisX.DateTimeScaleOptions.GridAlignment = DevExpress.XtraCharts.DateTimeGridAlignment.Year
        End If

        ' OrderBy is stable, so MeasureUnit is written first and the other settings follow in
        ' their given order.
        For Each setting In operation.chartProperties.OrderBy(Function(item) If(item.name = "AxisX.DateTimeScaleOptions.MeasureUnit", 0, 1))
            Dim owner As Object = Nothing
            Dim descriptor = ChartPresentationDescriptor(chart, setting.name, owner)
            If descriptor Is Nothing OrElse descriptor.IsReadOnly Then Throw New InvalidOperationException($"Chart presentation property '{setting.name}' is unavailable for this chart.")
            ' Enum values parse case-sensitively. Other types go through the descriptor's
            ' converter with the invariant culture.
            Dim value = If(descriptor.PropertyType.IsEnum, [Enum].Parse(descriptor.PropertyType, setting.value, False), descriptor.Converter.ConvertFromInvariantString(setting.value))
            If TypeOf value Is Double AndAlso Not Net48.IsFinite(CDbl(value)) OrElse TypeOf value Is Single AndAlso Not Net48.IsFinite(CSng(value)) Then
                Throw New InvalidOperationException("Chart presentation numbers must be finite.")
            End If
            ' Any GridSpacing path must be greater than zero, so "0" or "-1" throws before
            ' anything is written.
            If setting.name.EndsWith("GridSpacing", StringComparison.Ordinal) AndAlso Convert.ToDouble(value, CultureInfo.InvariantCulture) <= 0 Then Throw New InvalidOperationException("Chart grid spacing must be positive.")
            descriptor.SetValue(owner, value)
        Next

        Dim configuredSeries As New HashSet(Of String)(StringComparer.Ordinal)
        For Each seriesSetting In operation.seriesProperties
            ' Each series entry needs a unique, non-empty name that matches exactly one series in
            ' the chart. A name shared by two series throws.
            If seriesSetting Is Nothing OrElse String.IsNullOrWhiteSpace(seriesSetting.name) OrElse Not configuredSeries.Add(seriesSetting.name) Then Throw New InvalidOperationException("Series presentation entries require unique exact series names.")
            Dim targets = chart.Series.Cast(Of Series)().Where(Function(series) series.Name = seriesSetting.name).ToArray()
            If targets.Length <> 1 Then Throw New InvalidOperationException($"Series '{seriesSetting.name}' must identify exactly one existing series in chart '{chart.Name}'.")
            FinishedReportDesignerChartPresentation.Apply(targets(0), seriesSetting.properties)
        Next
    End Sub

    ''' <summary>
    ''' Walks a dotted path through property descriptors and returns the last one, with owner set by
    ''' reference to the object it must be applied to. Example: for "AxisX.Label.Angle" it starts at
    ''' the diagram, steps to AxisX and then Label, and returns Angle's descriptor with owner = the
    ''' Label object. An unlisted path, a null step or a missing property returns Nothing.
    ''' </summary>
    Friend Shared Function ChartPresentationDescriptor(chart As XRChart, path As String, ByRef owner As Object) As PropertyDescriptor
        If Not ChartPresentationProperties.Contains(path) Then Return Nothing

        owner = If(path.StartsWith("Axis", StringComparison.Ordinal), chart.Diagram, CType(chart, Object))
        Dim parts = path.Split("."c)
        For index = 0 To parts.Length - 1
            If owner Is Nothing Then Return Nothing
            Dim descriptor = TypeDescriptor.GetProperties(owner).Find(parts(index), False)
            If descriptor Is Nothing Then Return Nothing
            If index = parts.Length - 1 Then Return descriptor
            owner = descriptor.GetValue(owner)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Strips a leading "member." when the column is not found under the full name. Example: with
    ''' member "Orders" and field "Orders.Total", and no column literally named "Orders.Total", the
    ''' result is "Total". The result must then exist as a column or as a calculated field of that
    ''' member.
    ''' </summary>
    Private Shared Function NormalizeFieldName(report As XtraReport, dataMember As String, fieldName As String, Optional source As Object = Nothing) As String
        Dim table = ResolveBoundTable(If(source, report.DataSource), dataMember)
        Dim actual = fieldName
        If table IsNot Nothing AndAlso Not table.Columns.Contains(actual) AndAlso actual.StartsWith(dataMember & ".", StringComparison.Ordinal) Then
            actual = actual.Substring(dataMember.Length + 1)
        End If

        RequireField(report, dataMember, actual, source)
        Return actual
    End Function

    ''' <summary>
    ''' Each setting must be non-null and on the ordinal whitelist. Margins go to the report's
    ''' Margins, and every other setting goes through the target's writable property descriptor.
    ''' Settings are applied one at a time, so a failure leaves the earlier ones applied.
    ''' </summary>
    Friend Shared Sub SetProperties(target As Object, properties As IEnumerable(Of FinishedReportDesignerProperty))
        For Each setting In If(properties, Enumerable.Empty(Of FinishedReportDesignerProperty)())
            If setting Is Nothing OrElse Not AllowedProperties.Contains(setting.name) Then Throw New InvalidOperationException($"Report property '{setting?.name}' is unavailable.")
            If setting.name.StartsWith("Margin", StringComparison.Ordinal) Then
                Dim report = TryCast(target, XtraReport)
                If report Is Nothing Then
                    Throw New InvalidOperationException("Margins apply only to the report.")
                End If
                ' Margins must be non-negative invariant integers. MarginTop "40" sets Margins.Top
                ' to 40 and the HeightF of every root-level TopMarginBand to 40; BottomMarginBand
                ' works the same way.
                Dim margin = Integer.Parse(setting.value, CultureInfo.InvariantCulture)
                If margin < 0 Then
                    Throw New InvalidOperationException("Margins cannot be negative.")
                End If
                Select Case setting.name
                    Case "MarginLeft" : report.Margins.Left = margin
                    Case "MarginRight" : report.Margins.Right = margin
                    Case "MarginTop"
                        report.Margins.Top = margin
                        For Each topBand In report.Bands.OfType(Of TopMarginBand)()
                            topBand.HeightF = margin
                        Next
                    Case "MarginBottom"
                        report.Margins.Bottom = margin
                        For Each bottomBand In report.Bands.OfType(Of BottomMarginBand)()
                            bottomBand.HeightF = margin
                        Next
                End Select
            Else
                Dim descriptor = TypeDescriptor.GetProperties(target).Find(setting.name, False)
                If descriptor Is Nothing OrElse descriptor.IsReadOnly Then Throw New InvalidOperationException($"Property '{setting.name}' cannot be set on {target.GetType().Name}.")
                Dim value As Object
                ' A null value for a string property becomes "". Enums parse case-sensitively, and
                ' other types go through the invariant converter.
                If descriptor.PropertyType Is GetType(String) Then
                    value = If(setting.value, "")
                ElseIf descriptor.PropertyType.IsEnum Then
                    value = [Enum].Parse(descriptor.PropertyType, setting.value, False)
                Else
                    value = descriptor.Converter.ConvertFromInvariantString(setting.value)
                End If

                ' NaN and infinity are rejected for Single and Double values before anything is
                ' written.
                If (TypeOf value Is Single AndAlso Not Net48.IsFinite(CSng(value))) OrElse (TypeOf value Is Double AndAlso Not Net48.IsFinite(CDbl(value))) Then
                    Throw New InvalidOperationException("Numeric report properties must be finite.")
                End If
                descriptor.SetValue(target, value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' "report" and the report's own name always return the report. Otherwise the first item with
    ''' an ordinally equal Name is returned, searched in this order: bands, controls, calculated
    ''' fields, styles, formatting rules. A name found nowhere throws.
    ''' </summary>
    Friend Shared Function FindObject(report As XtraReport, name As String) As Object
        If name = "report" OrElse name = report.Name Then Return report
        Dim result = Enumerable.Concat(Enumerable.Concat(Enumerable.Concat(Enumerable.Concat(AllBands(report).Cast(Of Object)(), AllControls(report).Cast(Of Object)()), report.CalculatedFields.Cast(Of Object)()), report.StyleSheet.Cast(Of Object)()), report.FormattingRuleSheet.Cast(Of Object)()).
            FirstOrDefault(Function(item) String.Equals(CStr(TypeDescriptor.GetProperties(item).Find("Name", False)?.GetValue(item)), name, StringComparison.Ordinal))
        If result Is Nothing Then Throw New InvalidOperationException($"Report component '{name}' does not exist.")
        Return result
    End Function

    Private Shared Sub EnsureNewName(report As XtraReport, name As String)
        ' "Total_1" passes, while "1Total" and "my-name" fail. Char.IsLetter also accepts
        ' non-ASCII letters.
        If String.IsNullOrWhiteSpace(name) OrElse
           Not (Char.IsLetter(name(0)) OrElse name(0) = "_"c) OrElse
           name.Any(Function(ch) Not Char.IsLetterOrDigit(ch) AndAlso ch <> "_"c) Then
            Throw New InvalidOperationException("Native component names must be identifiers starting with a letter or underscore.")
        End If

        Dim existing As Object = Nothing
        Try
            ' FindObject's not-found exception means the name is free, so it is swallowed.
            ' "report" always resolves to the report and is therefore always in use.
            existing = FindObject(report, name)
        Catch ex As InvalidOperationException
        End Try

        If existing IsNot Nothing Then Throw New InvalidOperationException($"Component name '{name}' is already in use.")
    End Sub

    ''' <summary>
    ''' Lazy depth-first walk: each root band, then its SubBands recursively, then, for a
    ''' DetailReportBand, its nested bands.
    ''' </summary>
    Friend Shared Iterator Function AllBands(report As XtraReport) As IEnumerable(Of Band)
        For Each band As Band In report.Bands
            Yield band
            For Each subBand In SubBands(band)
                Yield subBand
            Next

            Dim detail = TryCast(band, DetailReportBand)
            If detail IsNot Nothing Then
                For Each nested In NestedBands(detail)
                    Yield nested
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Recurses through nested DetailReportBands, yielding each band before its SubBands and its
    ''' deeper bands.
    ''' </summary>
    Private Shared Iterator Function NestedBands(detail As DetailReportBand) As IEnumerable(Of Band)
        For Each band As Band In detail.Bands
            Yield band
            For Each subBand In SubBands(band)
                Yield subBand
            Next

            If TypeOf band Is DetailReportBand Then
                For Each nested In NestedBands(DirectCast(band, DetailReportBand))
                    Yield nested
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Yields every SubBand beneath the band, each one followed by its own SubBands.
    ''' </summary>
    Private Shared Iterator Function SubBands(band As Band) As IEnumerable(Of Band)
        For Each child As SubBand In band.SubBands
            Yield child
            For Each grandchild In SubBands(child)
                Yield grandchild
            Next
        Next
    End Function

    ''' <summary>
    ''' Lazily yields every non-band control under every band that AllBands reaches.
    ''' </summary>
    Friend Shared Iterator Function AllControls(report As XtraReport) As IEnumerable(Of XRControl)
        For Each band In AllBands(report)
            For Each control In Descendants(band)
                Yield control
            Next
        Next
    End Function

    ''' <summary>
    ''' Bands found among Controls are skipped and not descended into. AllBands reaches bands
    ''' through Bands and SubBands instead.
    ''' </summary>
    Private Shared Iterator Function Descendants(parent As XRControl) As IEnumerable(Of XRControl)
        For Each child As XRControl In parent.Controls
            If TypeOf child Is Band Then Continue For
            Yield child
            For Each grandchild In Descendants(child)
                Yield grandchild
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns the member of the nearest enclosing DetailReportBand, even when that member is
    ''' empty, and only falls back to the report's member when there is no such band.
    ''' </summary>
    Friend Shared Function DataMemberFor(control As XRControl, report As XtraReport) As String
        Dim current = control
        While current IsNot Nothing
            Dim detail = TryCast(current, DetailReportBand)
            If detail IsNot Nothing Then Return detail.DataMember
            current = current.Parent
        End While
        Return report.DataMember
    End Function

    ''' <summary>
    ''' Unlike DataMemberFor, this skips detail bands without a source. A control under a detail
    ''' band with member "Lines" and no source therefore gets member "Lines" but the report's
    ''' source.
    ''' </summary>
    Friend Shared Function DataSourceFor(control As XRControl, report As XtraReport) As Object
        Dim current = control
        While current IsNot Nothing
            Dim detail = TryCast(current, DetailReportBand)
            If detail IsNot Nothing AndAlso detail.DataSource IsNot Nothing Then Return detail.DataSource
            current = current.Parent
        End While
        Return report.DataSource
    End Function

    ''' <summary>
    ''' Returns the name unchanged when it resolves to a table. An empty name, or one that does not
    ''' resolve, throws.
    ''' </summary>
    Friend Shared Function RequireDataMember(report As XtraReport, name As String, Optional source As Object = Nothing) As String
        If String.IsNullOrWhiteSpace(name) OrElse ResolveBoundTable(If(source, report.DataSource), name) Is Nothing Then
            Throw New InvalidOperationException($"Data member '{name}' is not available in the current query dataset.")
        End If
        Return name
    End Function

    Friend Shared Sub RequireField(report As XtraReport, dataMember As String, name As String, Optional source As Object = Nothing)
        Dim table = ResolveBoundTable(If(source, report.DataSource), dataMember)
        If table Is Nothing Then
            Throw New InvalidOperationException($"Data member '{dataMember}' is unavailable in the component's existing bound data.")
        End If

        ' The calculated-field match uses =, so names and members are compared case-insensitively
        ' under Option Compare Text.
        If Not table.Columns.Contains(name) AndAlso Not report.CalculatedFields.Cast(Of CalculatedField)().Any(Function(field) field.Name = name AndAlso field.DataMember = dataMember) Then
            Throw New InvalidOperationException($"Field '{name}' is unavailable in '{dataMember}'.")
        End If
    End Sub

    ''' <summary>
    ''' A DataTable source is returned whatever the member. For a DataSet the order is: an exact
    ''' table name, then an empty member when there is only one table, then a dotted path. Example:
    ''' "Orders.OrderLines" starts at the Orders table and follows the relation OrderLines, which
    ''' must have Orders as its parent, to the child table. Any step that cannot be resolved returns
    ''' Nothing.
    ''' </summary>
    Friend Shared Function ResolveBoundTable(source As Object, dataMember As String) As DataTable
        If TypeOf source Is DataTable Then Return DirectCast(source, DataTable)
        Dim data = TryCast(source, DataSet)
        If data Is Nothing Then Return Nothing
        If data.Tables.Contains(dataMember) Then Return data.Tables(dataMember)
        If String.IsNullOrWhiteSpace(dataMember) AndAlso data.Tables.Count = 1 Then Return data.Tables(0)
        Dim segments = If(dataMember, "").Split("."c)
        Dim current As DataTable = Nothing
        For Each segment In segments
            If current Is Nothing AndAlso data.Tables.Contains(segment) Then
                current = data.Tables(segment)
            ElseIf data.Relations.Contains(segment) AndAlso (current Is Nothing OrElse ReferenceEquals(data.Relations(segment).ParentTable, current)) Then
                current = data.Relations(segment).ChildTable
            Else
                Return Nothing
            End If
        Next
        Return current
    End Function

    ''' <summary>
    ''' TryParse is case-sensitive, and IsDefined also rejects numeric strings such as "99" and flag
    ''' combinations such as "A, B" that are not single declared members.
    ''' </summary>
    Private Shared Function ParseEnum(Of T As Structure)(value As String) As T
        Dim result As T
        If Not [Enum].TryParse(value, False, result) OrElse Not [Enum].IsDefined(GetType(T), result) Then
            Throw New InvalidOperationException($"'{value}' is not a valid {GetType(T).Name}.")
        End If
        Return result
    End Function
End Class
