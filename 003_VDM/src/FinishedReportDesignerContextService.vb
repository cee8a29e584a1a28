' Turns a DevExpress report into text messages for a designer chat, and computes revision hashes
' that change whenever the report, its view settings or its data change. CaptureContextPayload
' copies report, component, data and view values into a payload. SerializeCapturedContext writes
' that payload as a markdown heading followed by JSON. BuildVoiceContext and
' WithoutDuplicateCapabilities later re-parse that heading-plus-JSON text and strip or compact
' sections. The capability catalog is built once by DescribeCapabilities and sent either inside
' the context or by itself through DescribeCapabilityMessage. Option Compare Text makes plain `=`
' string comparisons here case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts

''' <summary>
''' Holds no state: every member is Shared and works only on its arguments, so calls can be made in
''' any order.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerContextService

    ''' <summary>
    ''' Describes the installed native report capabilities, sharing identical writable property lists.
    ''' </summary>
    Friend Shared Function DescribeCapabilityMessage() As String
        ' Serializes the capability object into a mutable JsonObject using the registry's options,
        ' so its property lists can be rewritten in place before the final serialization.
        Dim rawCapabilities = JsonSerializer.SerializeToNode(DescribeCapabilities(),
            FinishedReportDesignerBridgitRegistry.JsonOptions).AsObject()
        ' schemaSets holds one copy of each distinct writable-property array. schemaSetNames maps
        ' the array's exact JSON text, compared ordinally, to the name of that copy.
        Dim schemaSets As New JsonObject()
        Dim schemaSetNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ' OfType skips any entry that is not an object. Only child objects change during the loop,
        ' never the array itself, so iterating is safe.
        For Each nativeType As JsonObject In rawCapabilities("nativeTypes").AsArray().OfType(Of JsonObject)()
            Dim properties = nativeType("writableProperties")
            Dim propertiesJson = properties.ToJsonString()
            Dim schemaSetName As String = Nothing
            ' Types with identical property lists share one set. For example, if the first and
            ' third types have the same list and the second differs, the sets are named p0, p1,
            ' p0, and only p0 and p1 are stored.
            If Not schemaSetNames.TryGetValue(propertiesJson, schemaSetName) Then
                ' The name is taken from the dictionary count before the new entry is added, so
                ' set names run p0, p1, p2 in first-seen order.
                schemaSetName = "p" & schemaSetNames.Count.ToString(CultureInfo.InvariantCulture)
                schemaSetNames.Add(propertiesJson, schemaSetName)
                ' Clones the array because it is still attached to nativeType at this point; a
                ' System.Text.Json node that already has a parent cannot be added to a second one.
                schemaSets(schemaSetName) = properties.DeepClone()
            End If
            ' Replaces the inline array with a reference to its set name; readers resolve it
            ' through writablePropertySets.
            nativeType.Remove("writableProperties")
            nativeType("writablePropertiesSet") = JsonValue.Create(schemaSetName)
        Next
        rawCapabilities("writablePropertySets") = schemaSets
        rawCapabilities("catalogNotice") = JsonValue.Create("Each nativeTypes.writablePropertiesSet names " _
            & "the exact array in writablePropertySets. This is the complete installed property catalog, " _
            & "without truncation.")
        ' The heading line separates this message from the report-context message, which uses a
        ' different heading. The JSON is wrapped under a single capabilities key.
        Return "# Native Report Capabilities" & ControlChars.CrLf _
            & JsonSerializer.Serialize(New With {.capabilities = rawCapabilities},
                FinishedReportDesignerBridgitRegistry.JsonOptions)
    End Function

    ''' <summary>
    ''' Reduces the report context for spoken requests; native properties, appearance and scripts are
    ''' left to the visible Designer chat.
    ''' </summary>
    Friend Shared Function BuildVoiceContext(context As String) As String
        ' This must match exactly, including the CRLF, the heading written by
        ' SerializeCapturedContext; otherwise the context is not recognised and only the hand-off
        ' text is returned.
        Dim marker As String = "# Current Finished Reports Designer Context" & ControlChars.CrLf
        ' When the input is empty, Nothing, or some other text, only the generic hand-off sentence
        ' is returned, and none of the original context is kept.
        If String.IsNullOrEmpty(context) OrElse Not context.StartsWith(marker, StringComparison.Ordinal) Then
            Return "The full report context remains available to the visible Designer chat. Hand off " _
                & "report-specific questions and changes to that chat."
        End If
        Dim body As JsonObject = Nothing
        ' The JSON is expected to fill the text from the end of the heading to the next CRLF.
        ' Everything from that CRLF onward is passed through unchanged. If there is no CRLF, the
        ' rest of the string is treated as JSON and the tail is empty.
        Dim newline As Integer = context.IndexOf(ControlChars.CrLf, marker.Length, StringComparison.Ordinal)
        If newline < 0 Then newline = context.Length
        Try
            ' A root that is valid JSON but not an object gives Nothing. Malformed text throws a
            ' JsonException, which the Catch below turns into the hand-off text.
            body = TryCast(JsonNode.Parse(context.Substring(marker.Length, newline - marker.Length)),
                JsonObject)
            If body Is Nothing Then
                ' Keeps the text that follows the JSON line, so only the unreadable JSON part is
                ' replaced by the hand-off sentence.
                Return "The full report context remains available to the visible Designer chat. Hand off " _
                    & "report-specific questions and changes to that chat." & context.Substring(newline)
            End If
            ' Trims each requested component's details down to bindings, summary and chart
            ' definitions by removing its native property list and the property list of each of
            ' its chart series.
            Dim componentDetails = TryCast(body("componentDetails"), JsonArray)
            If componentDetails IsNot Nothing Then
                For Each componentDetail As JsonObject In componentDetails.OfType(Of JsonObject)()
                    componentDetail.Remove("properties")
                    Dim chartSeries = TryCast(componentDetail("chartSeries"), JsonArray)
                    If chartSeries IsNot Nothing Then
                        For Each series As JsonObject In chartSeries.OfType(Of JsonObject)()
                            series.Remove("properties")
                        Next
                    End If
                Next
                ' The trimmed array is cloned under a new key because the original
                ' componentDetails entry is still attached to body and is removed in the next
                ' step.
                body("inspectedComponentDetails") = componentDetails.DeepClone()
            End If
            ' capabilities is dropped entirely here, unlike in WithoutDuplicateCapabilities, which
            ' moves it to a separate message. reportProperties and the original componentDetails
            ' go as well.
            For Each name As String In {"capabilities", "reportProperties", "componentDetails"}
                body.Remove(name)
            Next
            Dim componentInventory = TryCast(body("componentInventory"), JsonArray)
            If componentInventory IsNot Nothing Then
                For Each componentItem As JsonObject In componentInventory.OfType(Of JsonObject)()
                    ' Only the effective appearance is removed from inventory items; names, types,
                    ' parents, text and positions stay, so components can still be referred to.
                    componentItem.Remove("effectiveAppearance")
                Next
            End If
            Dim scripts = TryCast(body("scripts"), JsonObject)
            If scripts IsNot Nothing Then
                ' Removes script source, event signatures and their notices, keeping only the
                ' remaining script fields.
                scripts.Remove("availableEvents")
                scripts.Remove("eventCatalog")
                scripts.Remove("eventCatalogNotice")
                scripts.Remove("source")
                scripts.Remove("guidance")
                ' Adds sourceIncluded set to false so the payload itself records that script
                ' source is absent; CompactNativeMetadata tests the same flag.
                scripts("sourceIncluded") = JsonValue.Create(False)
            End If
            ' Styles and formatting rules keep their names, and rules keep their data member and
            ' condition; only their native property lists are removed.
            For Each collectionName As String In {"styles", "formattingRules"}
                Dim formattedItems = TryCast(body(collectionName), JsonArray)
                If formattedItems IsNot Nothing Then
                    For Each formattedItem As JsonObject In formattedItems.OfType(Of JsonObject)()
                        formattedItem.Remove("properties")
                    Next
                End If
            Next
            ' A catalog added earlier by CompactNativeMetadata would now be unreferenced, because
            ' every effectiveAppearance has been removed.
            body.Remove("effectiveAppearanceCatalog")
            body("voiceContextNotice") = JsonValue.Create("Fields, calculations, grouping, report " _
                & "components and saved requirements are supplied for spoken requests. Full native " _
                & "properties, appearance, assets and scripts remain available to the visible Designer " _
                & "model; hand off detailed inspection or changes rather than inferring omitted details.")
            ' The result is rebuilt with the same heading and tail, so it keeps the
            ' heading-plus-JSON format that these parsers recognise.
            Return marker & body.ToJsonString(FinishedReportDesignerBridgitRegistry.JsonOptions) _
                & context.Substring(newline)
        Catch ex As JsonException
            Return "The full report context remains available to the visible Designer chat. Hand off " _
                & "report-specific questions and changes to that chat." & context.Substring(newline)
        End Try
    End Function

    ''' <summary>
    ''' Removes the duplicated static capability catalog from reusable report context only.
    ''' </summary>
    Friend Shared Function WithoutDuplicateCapabilities(context As String) As String
        Dim marker As String = "# Current Finished Reports Designer Context" & ControlChars.CrLf
        ' Text without the context heading is returned unchanged. There is no Nothing check here,
        ' so callers must pass a string.
        If Not context.StartsWith(marker, StringComparison.Ordinal) Then Return context
        Dim body As JsonObject = Nothing
        Dim newline As Integer = context.IndexOf(ControlChars.CrLf, marker.Length, StringComparison.Ordinal)
        If newline < 0 Then newline = context.Length
        Try
            body = TryCast(JsonNode.Parse(context.Substring(marker.Length, newline - marker.Length)),
                                          JsonObject)
            ' A JSON root that is not an object also leaves the context unchanged.
            If body Is Nothing Then Return context
            ' Removes the static capability catalog, which DescribeCapabilityMessage can supply
            ' separately, and then shrinks the repeated appearance and event data.
            body.Remove("capabilities")
            CompactNativeMetadata(body)
            Return marker & body.ToJsonString(FinishedReportDesignerBridgitRegistry.JsonOptions) _
                & context.Substring(newline)
        Catch ex As JsonException
            ' Malformed JSON returns the original text rather than a partial rewrite.
            Return context
        End Try
    End Function

    ''' <summary>
    ''' Runs two separate compactions on the parsed context. Each is skipped when its catalog key is
    ''' already present, so running this twice on the same body does not compact again. Appearances
    ''' are handled first, so the early Return in the script branch never skips them.
    ''' </summary>
    Private Shared Sub CompactNativeMetadata(body As JsonObject)
        Dim inventory = TryCast(body("componentInventory"), JsonArray)
        If inventory IsNot Nothing AndAlso body("effectiveAppearanceCatalog") Is Nothing Then
            Dim catalog As New JsonObject()
            ' Groups inventory items by the exact JSON text of their appearance and keeps only
            ' groups with more than one member; unique appearances stay inline. For example, if A
            ' and C share appearance X and B's is unique, catalog a0 holds X, A and C become
            ' {catalogRef:"a0"}, and B is unchanged.
            Dim duplicateGroups = inventory.OfType(Of JsonObject)().Where(Function(item) item("effectiveAppearance") IsNot Nothing) _
                .GroupBy(Function(item) item("effectiveAppearance").ToJsonString(), StringComparer.Ordinal) _
                .Where(Function(group) group.Count() > 1).ToArray()
            For Each duplicateGroup In duplicateGroups
                ' GroupBy keeps the order in which keys first appear, so catalog names a0, a1
                ' follow inventory order.
                Dim catalogRef = "a" & catalog.Count.ToString(CultureInfo.InvariantCulture)
                ' Cloned from the first member before the loop below replaces that member's own
                ' node with a reference.
                catalog(catalogRef) = duplicateGroup.First()("effectiveAppearance").DeepClone()
                For Each item In duplicateGroup
                    item("effectiveAppearance") = New JsonObject From {{"catalogRef", JsonValue.Create(catalogRef)}}
                Next
            Next
            ' The catalog key is added only when at least one appearance was shared.
            If catalog.Count > 0 Then body("effectiveAppearanceCatalog") = catalog
        End If

        Dim scripts = TryCast(body("scripts"), JsonObject)
        ' The null-conditional returns Nothing when there is no scripts object, which skips the
        ' event compaction entirely.
        Dim availableEvents = TryCast(scripts?("availableEvents"), JsonArray)
        If availableEvents IsNot Nothing AndAlso scripts("eventCatalog") Is Nothing Then
            ' A JSON false value converts to the text "false". With Option Compare Text, "False"
            ' would also match. A missing flag gives Nothing, which does not match.
            If scripts("sourceIncluded")?.ToString() = "false" Then
                ' Without script source, event signatures are dropped instead of cataloged, and
                ' the notice tells the reader to request the report component to get them back.
                scripts("availableEvents") = New JsonArray()
                scripts("eventCatalogNotice") = JsonValue.Create("Request component 'report' for complete " _
                    & "script source and installed event signatures before editing scripts.")
                Return
            End If
            Dim eventCatalog As New JsonObject()
            Dim eventReferences As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' Replaces every event entry with a short reference, not only the duplicated ones.
            ' Identical signatures, compared as exact JSON text, share one reference. For example,
            ' two components that both expose the same event each list "e0", and eventCatalog
            ' holds it once.
            For Each componentEvents As JsonObject In availableEvents.OfType(Of JsonObject)()
                Dim events = TryCast(componentEvents("events"), JsonArray)
                ' Component entries without an events array are left exactly as they are.
                If events Is Nothing Then Continue For
                Dim compactEvents As New JsonArray()
                For Each availableEvent As JsonNode In events
                    Dim eventJson = availableEvent.ToJsonString()
                    Dim eventCatalogRef As String = Nothing
                    If Not eventReferences.TryGetValue(eventJson, eventCatalogRef) Then
                        eventCatalogRef = "e" & eventReferences.Count.ToString(CultureInfo.InvariantCulture)
                        eventReferences.Add(eventJson, eventCatalogRef)
                        ' Cloned because the original node stays attached to the old events array
                        ' until that array is replaced below.
                        eventCatalog(eventCatalogRef) = availableEvent.DeepClone()
                    End If
                    compactEvents.Add(JsonValue.Create(eventCatalogRef))
                Next
                componentEvents("events") = compactEvents
            Next
            scripts("eventCatalog") = eventCatalog
            scripts("eventCatalogNotice") = JsonValue.Create("Each availableEvents.events entry names the " _
                & "exact eventName, delegateType and parameters in eventCatalog. All native events and " _
                & "component assignments are preserved.")
        End If

    End Sub

    ''' <summary>
    ''' Serializes the report's page, band and control geometry.
    ''' </summary>
    Friend Shared Function DescribeLayoutGeometry(report As XtraReport) As String
        ' All geometry values below are in this report unit and are not converted.
        Dim unit = report.ReportUnit.ToString()
        ' Printable size is the page size minus opposite margins; for example, a width of 850 with
        ' left and right margins of 100 gives 650.
        Dim printableWidth As Single = report.PageWidth - report.Margins.Left - report.Margins.Right
        Dim printableHeight As Single = report.PageHeight - report.Margins.Top - report.Margins.Bottom
        Dim margins As New Dictionary(Of String, Single) From {
            {"left", report.Margins.Left}, {"right", report.Margins.Right},
            {"top", report.Margins.Top}, {"bottom", report.Margins.Bottom}}
        ' For each band, contentBottom is the largest TopF plus HeightF among its visible non-band
        ' children, or 0 when there are none. For example, a visible label at top 10 with height
        ' 25 and a hidden line at top 50 give 35. Child bands are left out of both contentBottom
        ' and controls.
        Return JsonSerializer.Serialize(New With {
            .unit = unit, .printableWidth = printableWidth, .printableHeight = printableHeight,
            .pageWidth = report.PageWidth, .pageHeight = report.PageHeight, .margins = margins,
            .bands = FinishedReportDesignerNativeBuilder.AllBands(report).Select(
                Function(band) New With {
                    .name = band.Name,
                    .typeName = band.GetType().Name,
                    .parent = If(band.Parent?.Name, "report"),
                    .height = band.HeightF,
                    .visible = band.Visible,
                    .contentBottom = band.Controls.Cast(Of XRControl)().Where(Function(control) TypeOf control IsNot Band AndAlso
                                                                                 control.Visible).Select(
                        Function(control) control.TopF + control.HeightF).DefaultIfEmpty(0.0F).Max(),
                    .controls = band.Controls.Cast(Of XRControl)().Where(Function(control) TypeOf control IsNot Band) _
                        .Select(Function(control) DescribeLayoutControl(control)).ToArray()}).ToArray()})
    End Function

    ''' <summary>
    ''' Recursively describes a control and its children. A table is described through its rows and
    ''' cells instead of its Controls collection, so each cell appears exactly once.
    ''' </summary>
    Private Shared Function DescribeLayoutControl(control As XRControl) As Object
        Dim table = TryCast(control, XRTable)
        ' Padding has its own DPI. This ratio converts padding values into the control's units;
        ' for example, control Dpi 100, padding Dpi 96 and LeftF 4 give about 4.17. When the
        ' padding DPI is 0, the ratio stays Nothing and every paddingUnits value becomes Nothing.
        Dim unitsPerPixel As Single? = Nothing
        With control.Padding
            If .Dpi > 0 Then unitsPerPixel = control.Dpi / .Dpi
        End With
        Dim paddingUnits = New With {
            .left = control.Padding.LeftF * unitsPerPixel, .right = control.Padding.RightF * unitsPerPixel,
            .top = control.Padding.TopF * unitsPerPixel, .bottom = control.Padding.BottomF * unitsPerPixel}
        ' Raw padding with its DPI and the converted paddingUnits are both included, so a reader
        ' can choose either scale.
        Return New With {
            .name = control.Name, .typeName = control.GetType().Name, .dpi = control.Dpi,
            .left = control.LeftF, .top = control.TopF, .width = control.WidthF, .height = control.HeightF,
            .right = control.LeftF + control.WidthF, .bottom = control.TopF + control.HeightF,
            .visible = control.Visible, .canGrow = control.CanGrow, .canShrink = control.CanShrink,
            .textAlignment = control.TextAlignment.ToString(), .appearance = DescribeAppearance(control),
            .padding = New With {.left = control.Padding.Left, .right = control.Padding.Right,
                                 .top = control.Padding.Top, .bottom = control.Padding.Bottom,
                                 .dpi = control.Padding.Dpi},
            .paddingUnits = paddingUnits,
            .controls = If(table IsNot Nothing, Array.Empty(Of Object)(),
               control.Controls.Cast(Of XRControl)().Select(Function(child) DescribeLayoutControl(child)).ToArray()),
            .rows = If(table Is Nothing, Array.Empty(Of Object)(),
               table.Rows.Cast(Of XRTableRow)().Select(Function(row) CObj(New With {
                   .name = row.Name, .height = row.HeightF, .weight = row.Weight,
                   .cells = row.Cells.Cast(Of XRTableCell)().Select(Function(cell) DescribeLayoutControl(cell)).ToArray()})) _
                   .ToArray())}
    End Function

    ''' <summary>
    ''' Exports the native layout exactly as DevExpress persists it in .repx files.
    ''' </summary>
    Friend Shared Function ExportLayout(report As XtraReport) As Byte()
        ' Writes the layout through DevExpress's own XML persistence and returns the bytes held by
        ' the memory stream.
        Using stream As New MemoryStream()
            report.SaveLayoutToXml(stream)
            Return stream.ToArray()
        End Using
    End Function

    Friend Shared Function WithAttachmentRevision(contentRevision As String,
                                                  attachmentId As String) As String
        ' Derives a revision tied to one attachment by hashing the UTF-8 text of the content
        ' revision, a colon and the attachment id, then hex-encoding the result with Net48. The
        ' same inputs always give the same string.
        Return Net48.ToHexString(Net48.HashData(
            System.Text.Encoding.UTF8.GetBytes(contentRevision & ":" & attachmentId)))
    End Function

    Friend Shared Function ComputeRevision(layout As Byte(), data As DataSet, liveData As DataTable, view As ViewInfo,
                                           report As XtraReport, attachmentId As String,
                                           Optional bindings As FinishedReportDesignerBoundData = Nothing) As String
        ' Captures the view and report metadata first, then hashes it together with the layout and
        ' data.
        Return ComputeCapturedRevision(layout, data, liveData,
                                       CaptureRevisionMetadata(view, report, attachmentId), bindings)
    End Function

    Friend Shared Function CaptureRevisionMetadata(view As ViewInfo, report As XtraReport,
                                                   attachmentId As String) As String()
        ' Returns four strings. The first ties the revision to the attachment id and to the
        ' current report and view objects through their hash codes. The second joins the view's
        ' filter and detail text with line feeds, so "ab" plus "c" differs from "a" plus "bc". The
        ' last two are Newtonsoft JSON of the parameters and settings.
        Return {
            attachmentId & ":" & report.GetHashCode().ToString(CultureInfo.InvariantCulture) _
                & ":" & view.GetHashCode().ToString(CultureInfo.InvariantCulture),
            view.AdvancedDetails & ControlChars.Lf & view.AdvancedFiltering & ControlChars.Lf &
                view.AdvancedFilteringPost & ControlChars.Lf & view.FinishedReportDatatable,
            Newtonsoft.Json.JsonConvert.SerializeObject(view.Parameters),
            Newtonsoft.Json.JsonConvert.SerializeObject(New With {view.FRDesignerBridgitSettings,
                                                                 view.SubReportLinks, view.SubReports})}
    End Function

    Friend Shared Function ComputeCapturedRevision(layout As Byte(), data As DataSet, liveData As DataTable,
                                                  metadata As String(),
                                                  bindings As FinishedReportDesignerBoundData) As String
        ' Order matters: layout, then the bindings fingerprint, metadata, the dataset XML and the
        ' live table snapshot are appended in that sequence. Any changed byte or reordering gives
        ' a different SHA-256 hex string. data is always written, so it must not be Nothing;
        ' liveData and bindings are optional.
        Using digest = System.Security.Cryptography.IncrementalHash.CreateHash(System.Security.Cryptography.HashAlgorithmName.SHA256)
            digest.AppendData(layout)
            If bindings IsNot Nothing Then digest.AppendData(System.Text.Encoding.UTF8.GetBytes(bindings.Fingerprint()))
            For Each value In metadata
                digest.AppendData(System.Text.Encoding.UTF8.GetBytes(value))
            Next
            Using stream As New MemoryStream()
                ' Writing the schema as well means changes to columns, types or relations alter
                ' the revision even when row values stay the same.
                data.WriteXml(stream, XmlWriteMode.WriteSchema)
                digest.AppendData(stream.ToArray())
            End Using
            If liveData IsNot Nothing Then
                Using stream As New MemoryStream()
                    WriteTableSnapshot(liveData, stream)
                    digest.AppendData(stream.ToArray())
                End Using
            End If
            Return Net48.ToHexString(digest.GetHashAndReset())
        End Using
    End Function

    ''' <summary>
    ''' DataTable.WriteXml throws when TableName is empty. An unnamed table is therefore serialized
    ''' through a named copy, which leaves the caller's table unchanged and is disposed afterwards.
    ''' </summary>
    Friend Shared Sub WriteTableSnapshot(table As DataTable, stream As Stream)
        If Not String.IsNullOrEmpty(table.TableName) Then
            table.WriteXml(stream, XmlWriteMode.WriteSchema)
        Else
            Using serialized As DataTable = table.Copy()
                serialized.TableName = "BridgitQuerySnapshot"
                serialized.WriteXml(stream, XmlWriteMode.WriteSchema)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Serializes every report element and expression the visible Designer model needs.
    ''' The sent rows are samples.
    ''' </summary>
    Friend Shared Function BuildContext(report As XtraReport, data As DataSet, view As ViewInfo,
                                        revision As String, componentNames As IEnumerable(Of String),
                                        allComponents As Boolean, canUndo As Boolean) As String
        ' Equivalent to calling CaptureContextPayload and then SerializeCapturedContext with the
        ' same arguments.
        Return SerializeCapturedContext(CaptureContextPayload(report, data, view, revision,
                                                              componentNames, allComponents, canUndo))
    End Function

    ''' <summary>
    ''' Converts a captured payload into the model message.
    ''' </summary>
    Friend Shared Function SerializeCapturedContext(payload As Object) As String
        ' BuildVoiceContext and WithoutDuplicateCapabilities read the JSON only up to the first
        ' CRLF after this heading, so the payload must serialize onto a single line.
        Return "# Current Finished Reports Designer Context" & ControlChars.CrLf _
            & JsonSerializer.Serialize(payload, FinishedReportDesignerBridgitRegistry.JsonOptions)
    End Function

    ''' <summary>
    ''' Reads report, component, data, and view objects into a payload of copied values.
    ''' </summary>
    Friend Shared Function CaptureContextPayload(report As XtraReport, data As DataSet, view As ViewInfo,
                                                 revision As String, componentNames As IEnumerable(Of String),
                                                 allComponents As Boolean, canUndo As Boolean) As Object
        ' Nothing is treated as no requested names. Matching is ordinal, so component names must
        ' match exactly, including case.
        Dim requested As New HashSet(Of String)(If(componentNames, Enumerable.Empty(Of String)()), StringComparer.Ordinal)
        ' Bands come first, then controls. The list is materialized because it is enumerated
        ' several times below: for details, the inventory and unknownComponents.
        Dim components = FinishedReportDesignerNativeBuilder.AllBands(report).Cast(Of XRControl)().Concat(
            FinishedReportDesignerNativeBuilder.AllControls(report)).ToList()
        ' Full property, binding and chart details are produced only for requested components, or
        ' for all components when allComponents is set.
        Dim writableComponents = components.Where(Function(component) allComponents OrElse requested.Contains(component.Name))
        Dim componentSchemas = writableComponents.Select(
                Function(component) New With {
                    .name = component.Name,
                    .typeName = component.GetType().Name,
                    .properties = DescribeProperties(component),
                    .expressionBindings = component.ExpressionBindings.Select(
                        Function(binding) New With {.eventName = binding.EventName, .propertyName = binding.PropertyName,
                                                    .expression = binding.Expression}).ToArray(),
                    .dataBindings = component.DataBindings.Cast(Of XRBinding)().Select(
                        Function(binding) New With {.propertyName = binding.PropertyName, .dataMember = binding.DataMember,
                                                    .formatString = binding.FormatString}).ToArray(),
                    .summary = If(TypeOf component Is XRLabel, DescribeProperties(DirectCast(component, XRLabel).Summary), Array.Empty(Of Object)()),
                    .chartSeries = DescribeChart(component)}).ToArray()
        ' Each table contributes at most 12 sample rows. Each row is an array of RenderValue
        ' strings in column order, and rowCount still reports the table's full size.
        Dim sourceSchemas = data.Tables.Cast(Of DataTable)().Select(
            Function(table) New With {
                .name = table.TableName, .rowCount = table.Rows.Count,
                .columns = table.Columns.Cast(Of DataColumn)().Select(Function(column) New With {
                    .name = column.ColumnName, .dataType = column.DataType.Name, .allowDBNull = column.AllowDBNull}).ToArray(),
                .sampleRows = table.Rows.Cast(Of DataRow)().Take(12).Select(Function(row) table.Columns.Cast(Of DataColumn)().Select(
                    Function(column) RenderValue(row(column))).ToArray()).ToArray()}).ToArray()
        ' Script details are requested in full only when everything, or the special name "report",
        ' is requested. unknownComponents lists requested names that match no component and are
        ' not "report"; for example, requesting label1, report and ghost when only label1 exists
        ' yields ghost.
        Return New With {
            .revision = revision,
            .reportName = report.Name,
            .viewName = view.ViewName,
            .dataMember = report.DataMember,
            .advancedDetails = view.AdvancedDetails,
            .filterString = report.FilterString,
            .canUndo = canUndo,
            .reportProperties = DescribeProperties(report),
            .scriptLanguage = report.ScriptLanguage.ToString(),
            .scripts = FinishedReportDesignerScripts.Describe(report, allComponents OrElse requested.Contains("report")),
            .capabilities = DescribeCapabilities(),
            .pageGeometry = New With {
                .pageWidth = report.PageWidth, .pageHeight = report.PageHeight,
                .marginLeft = report.Margins.Left, .marginRight = report.Margins.Right,
                .marginTop = report.Margins.Top, .marginBottom = report.Margins.Bottom,
                .unit = report.ReportUnit.ToString(), .dpi = report.Dpi,
                .printableWidth = report.PageWidth - report.Margins.Left - report.Margins.Right,
                .printableHeight = report.PageHeight - report.Margins.Top - report.Margins.Bottom},
            .unknownComponents = requested.Except(components.Select(Function(component) component.Name).Append("report"),
                                                  StringComparer.Ordinal).ToArray(),
            .systemPrompt = If(view.FRDesignerBridgitSettings?.SystemPrompt, ""),
            .prompt = If(view.FRDesignerBridgitSettings?.Prompt, ""),
            .dataSources = sourceSchemas,
            .additionalSources = DescribeSources(report),
            .relations = data.Relations.Cast(Of DataRelation)().Select(
                Function(relation) New With {
                    .name = relation.RelationName, .parentTable = relation.ParentTable.TableName,
                    .childTable = relation.ChildTable.TableName,
                    .parentColumns = relation.ParentColumns.Select(Function(column) column.ColumnName).ToArray(),
                    .childColumns = relation.ChildColumns.Select(Function(column) column.ColumnName).ToArray()}).ToArray(),
            .parameters = report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().Select(
                Function(parameter) New With {.name = parameter.Name, .typeName = parameter.Type.Name,
                                              .value = RenderValue(parameter.Value)}).ToArray(),
            .calculatedFields = report.CalculatedFields.Cast(Of CalculatedField)().Select(
                Function(field) New With {.name = field.Name, .dataMember = field.DataMember,
                                          .expression = field.Expression, .fieldType = field.FieldType.ToString()}).ToArray(),
            .styles = report.StyleSheet.Cast(Of XRControlStyle)().Select(
                Function(style) New With {.name = style.Name, .properties = DescribeProperties(style)}).ToArray(),
            .formattingRules = report.FormattingRuleSheet.Cast(Of FormattingRule)().Select(
                Function(rule) New With {.name = rule.Name, .dataMember = rule.DataMember, .condition = rule.Condition,
                                         .properties = DescribeProperties(rule.Formatting)}).ToArray(),
            .componentInventory = components.Select(
                Function(component) New With {
                    .name = component.Name, .typeName = component.GetType().Name,
                    .parent = If(component.Parent?.Name, "report"), .text = component.Text,
                    .left = component.LeftF, .top = component.TopF, .width = component.WidthF, .height = component.HeightF,
                    .effectiveAppearance = DescribeAppearance(component)}).ToArray(),
            .componentDetails = componentSchemas,
            .groups = FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of GroupHeaderBand)().Select(
                Function(band) New With {.band = band.Name, .fields = band.GroupFields.Cast(Of GroupField)().Select(
                    Function(field) New With {.fieldName = field.FieldName, .sortOrder = field.SortOrder.ToString()}).ToArray()}).ToArray(),
            .sorting = FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of DetailBand)().Select(
                Function(band) New With {.band = band.Name, .fields = band.SortFields.Cast(Of GroupField)().Select(
                    Function(field) New With {.fieldName = field.FieldName, .sortOrder = field.SortOrder.ToString()}).ToArray()}).ToArray(),
            .subreports = FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRSubreport)().Select(
                Function(control) New With {.name = control.Name, .reportSource = control.ReportSource?.Name,
                                            .dataMember = control.ReportSource?.DataMember,
                                            .hasDataSource = control.ReportSource?.DataSource IsNot Nothing}).ToArray(),
            .sampleRowsNotice = "sampleRows contain at most 12 rows per table for design context; candidate rendering uses the " &
                "complete current dataset.",
            .componentDetailsNotice = If(allComponents, "All component properties and expressions are included.",
                "Request component names or requestAllComponents for full properties and expressions; no XML is truncated.")}
    End Function

    ''' <summary>
    ''' Lists data sources attached to individual components that differ from the report's own
    ''' source, with the same schema and 12-row samples used for the main dataset.
    ''' </summary>
    Private Shared Function DescribeSources(report As XtraReport) As Object()
        Dim sources As New List(Of Object)()
        For Each source In FinishedReportDesignerBoundData.SourceObjects(report)
            Dim sourceObject = source.Value
            ' The DataSource and DataMember properties are read through TypeDescriptor, so any
            ' source object that exposes them works without a common base type; objects without
            ' them give Nothing.
            Dim dataSource = TypeDescriptor.GetProperties(sourceObject).Find("DataSource", False)?.GetValue(sourceObject)
            ' Identity comparison: a component bound to the very same object as the report is
            ' skipped, because that data already appears under dataSources.
            If dataSource Is Nothing OrElse ReferenceEquals(dataSource, report.DataSource) Then Continue For
            Dim tables As IEnumerable(Of DataTable) = Nothing
            ' A DataSet contributes all of its tables and a DataTable contributes only itself; any
            ' other kind of data source is skipped.
            If TypeOf dataSource Is DataSet Then tables = CType(dataSource, DataSet).Tables.Cast(Of DataTable)()
            If TypeOf dataSource Is DataTable Then tables = {CType(dataSource, DataTable)}
            If tables Is Nothing Then Continue For
            sources.Add(New With {
                .name = source.Key,
                .dataMember = TypeDescriptor.GetProperties(sourceObject).Find("DataMember", False)?.GetValue(sourceObject),
                .tables = tables.Select(Function(table) New With {
                    .name = table.TableName, .rowCount = table.Rows.Count,
                    .columns = table.Columns.Cast(Of DataColumn)().Select(Function(column) New With {
                        .name = column.ColumnName, .dataType = column.DataType.Name, .allowDBNull = column.AllowDBNull}).ToArray(),
                    .sampleRows = table.Rows.Cast(Of DataRow)().Take(12).Select(Function(row) table.Columns.Cast(Of DataColumn)().
                        Select(Function(column) RenderValue(row(column))).ToArray()).ToArray()}).ToArray()})
        Next
        Return sources.ToArray()
    End Function

    ''' <summary>
    ''' Non-chart components get an empty array. A chart with a recipe is described from that recipe
    ''' as scripted_points; any other chart is described from its native series.
    ''' </summary>
    Private Shared Function DescribeChart(component As XRControl) As Object()
        Dim chart As XRChart = TryCast(component, XRChart)
        If chart Is Nothing Then Return Array.Empty(Of Object)()
        Dim recipe As FinishedReportDesignerChartPoints.Specification = FinishedReportDesignerChartPoints.ReadSpecification(chart)
        If recipe IsNot Nothing Then
            ' Sorting and presentation values are read from the chart series at the same index as
            ' the recipe definition, so the recipe order must match the chart's series order.
            ' Appearance is instead looked up by series name, which is case-insensitive under
            ' Option Compare Text. Recipes older than version 2 report an empty measure unit.
            Return recipe.series.Select(
                Function(definition) CObj(New With {
                    .name = definition.name, .viewType = definition.viewType, .argumentField = definition.argumentField,
                    .valueFields = definition.valueFields.ToArray(), .summaryFunction = definition.summaryFunction,
                    .filterExpression = definition.filterExpression, .mode = "scripted_points",
                    .runtime = "Desktop BRATAREX / FinishedReportDesignerChartPoints; not available in QuaneVo",
                    .pointSortOrder = chart.Series(recipe.series.IndexOf(definition)).SeriesPointsSorting.ToString(),
                    .pointSortKey = chart.Series(recipe.series.IndexOf(definition)).SeriesPointsSortingKey.ToString(),
                    .appearance = FinishedReportDesignerCapabilities.DescribeAppearance(chart.Series.Cast(Of Series)().
                        FirstOrDefault(Function(series) series.Name = definition.name)),
                    .presentation = FinishedReportDesignerChartPresentation.Describe(chart.Series(recipe.series.IndexOf(definition))),
                    .timeGrainSemantics = If(recipe.version < 2, "Exact supplied argument values (legacy recipe).",
                       "Explicit declared time grain, otherwise exact supplied arguments; no second axis " &
                       "aggregation."),
                    .dateTimeMeasureUnit = If(recipe.version < 2, "", definition.dateTimeMeasureUnit),
                    .dateTimeMeasureUnitMultiplier = definition.dateTimeMeasureUnitMultiplier,
                    .chartPresentation = DescribeChartPresentation(chart),
                    .chartParameters = chart.Parameters.Cast(Of XRControlParameter)().Select(
                        Function(parameter) New With {.name = parameter.Name, .dataMember = parameter.DataMember,
                                                      .reportParameter = If(parameter.Parameter?.Name, "")}).ToArray()})).ToArray()
        End If
        ' The axis time unit exists only for an XY diagram; other diagram types leave it as
        ' Nothing.
        Dim defaultUnit As DateTimeScaleOptions = TryCast(chart.Diagram, XYDiagram)?.AxisX.DateTimeScaleOptions
        ' The axis unit counts only when its scale mode is Manual. In any other mode the axis
        ' chooses its own unit, so no fixed value can be reported.
        Dim axisMeasureUnit As Boolean = defaultUnit IsNot Nothing AndAlso
            defaultUnit.ScaleMode = ScaleMode.Manual
        ' The measure unit comes from the series when it does not follow the axis, from the axis
        ' when it does and the axis is Manual, and is otherwise empty. For example, a series
        ' following a Manual Month axis reports "Month" and the axis multiplier, while one
        ' following an automatic axis reports "" and its own multiplier.
        Return chart.Series.Cast(Of DevExpress.XtraCharts.Series)().Select(
            Function(series) CObj(New With {
                .name = series.Name, .viewType = series.View.GetType().Name, .argumentField = series.ArgumentDataMember,
                .valueFields = series.ValueDataMembers.Cast(Of String)().ToArray(),
                .summaryFunction = series.QualitativeSummaryOptions.SummaryFunction, .filterExpression = series.FilterString,
                .dateTimeMeasureUnit = If(Not series.DateTimeSummaryOptions.UseAxisMeasureUnit, series.DateTimeSummaryOptions.MeasureUnit.ToString(),
                   If(Not axisMeasureUnit, "", defaultUnit.MeasureUnit.ToString())),
                .dateTimeMeasureUnitMultiplier = If(series.DateTimeSummaryOptions.UseAxisMeasureUnit AndAlso axisMeasureUnit,
                   defaultUnit.MeasureUnitMultiplier, series.DateTimeSummaryOptions.MeasureUnitMultiplier),
                .labelsVisibility = series.LabelsVisibility.ToString(), .pointSortOrder = series.SeriesPointsSorting.ToString(),
                .pointSortKey = series.SeriesPointsSortingKey.ToString(),
                .appearance = FinishedReportDesignerCapabilities.DescribeAppearance(series),
                .presentation = FinishedReportDesignerChartPresentation.Describe(series),
                .chartPresentation = DescribeChartPresentation(chart),
                .chartParameters = chart.Parameters.Cast(Of XRControlParameter)().Select(
                        Function(parameter) New With {.name = parameter.Name, .dataMember = parameter.DataMember,
                                                      .reportParameter = If(parameter.Parameter?.Name, "")}).ToArray(),
                .properties = DescribeProperties(series)})).ToArray()

    End Function

    ''' <summary>
    ''' Presentation property names are sorted ordinally so the output order is stable. Names with
    ''' no descriptor, or with a read-only descriptor, are skipped.
    ''' </summary>
    Private Shared Function DescribeChartPresentation(chart As XRChart) As Object()
        Dim presentation As New List(Of Object)()
        For Each propertyName As String In FinishedReportDesignerNativeBuilder.ChartPresentationProperties.OrderBy(
                Function(value) value, StringComparer.Ordinal)
            Dim target As Object = Nothing
            ' Returns the descriptor and sets target to the object that actually owns the
            ' property, which may differ from the chart; the value must then be read from target.
            Dim prop As PropertyDescriptor = FinishedReportDesignerNativeBuilder.ChartPresentationDescriptor(chart, propertyName, target)
            If prop Is Nothing OrElse prop.IsReadOnly Then Continue For
            presentation.Add(New With {.name = propertyName, .value = PropertyValue(prop, target),
                              .allowedValues = If(prop.PropertyType.IsEnum, System.Enum.GetNames(prop.PropertyType), Array.Empty(Of String)())})
        Next
        Return presentation.ToArray()
    End Function

    ''' <summary>
    ''' Only allowlisted properties are reported, each with its value as an invariant string, its
    ''' read-only flag and its enum names where it has them.
    ''' </summary>
    Friend Shared Function DescribeProperties(target As Object) As Object()
        Dim properties As List(Of Object) = TypeDescriptor.GetProperties(target).Cast(Of PropertyDescriptor)() _
            .Where(Function(prop) FinishedReportDesignerNativeBuilder.AllowedProperties.Contains(prop.Name)) _
            .Select(Function(prop) CObj(New With {.name = prop.Name, .value = PropertyValue(prop, target), .isReadOnly = prop.IsReadOnly,
                                         .allowedValues = If(prop.PropertyType.IsEnum, System.Enum.GetNames(prop.PropertyType),
                                            Array.Empty(Of String)())})).ToList()
        Dim reportDefinition As XtraReport = TryCast(target, XtraReport)
        ' A report also gets margin pseudo-properties. ReportMarginProperties entries are paired
        ' by index with left, right, top and bottom, so that array must list them in that order
        ' and have no more than four.
        If reportDefinition IsNot Nothing Then
            Dim margins As Single() = {reportDefinition.Margins.Left, reportDefinition.Margins.Right,
                                       reportDefinition.Margins.Top, reportDefinition.Margins.Bottom}
            For marginIndex As Integer = 0 To FinishedReportDesignerNativeBuilder.ReportMarginProperties.Length - 1
                properties.Add(New With {.name = FinishedReportDesignerNativeBuilder.ReportMarginProperties(marginIndex),
                    .value = margins(marginIndex).ToString(CultureInfo.InvariantCulture), .isReadOnly = False,
                    .allowedValues = Array.Empty(Of String)()})
            Next
        End If
        Return properties.ToArray()
    End Function

    ''' <summary>
    ''' Describes the style that actually applies to the control, along with its own style names and
    ''' priority flags.
    ''' </summary>
    Friend Shared Function DescribeAppearance(control As XRControl) As Object
        Try
            Dim style As XRControlStyle = control.GetEffectiveStyle()
            Return New With {
                .properties = DescribeProperties(style), .textFormatString = control.TextFormatString,
                .padding = New With {.leftF = style.Padding.LeftF, .rightF = style.Padding.RightF, .topF = style.Padding.TopF,
                                     .bottomF = style.Padding.BottomF, .dpi = style.Padding.Dpi},
                .styleName = control.StyleName,
                .oddStyleName = control.OddStyleName, .evenStyleName = control.EvenStyleName,
                .stylePriority = TypeDescriptor.GetProperties(control.StylePriority).Cast(Of PropertyDescriptor)().
                    Where(Function(prop) prop.PropertyType Is GetType(Boolean)).
                    Select(Function(prop) New With {.name = prop.Name, .enabled = CBool(prop.GetValue(control.StylePriority))}).ToArray(),
                .notice = "Native effective appearance snapshot. Effective padding has its own DPI; convert to " &
                    "capabilities.paddingValues.dpi when supplying a Padding operation. Expressions, " &
                    "conditional formatting and odd/even styles can vary by printed row; retrieve " &
                    "component details when needed."}
        Catch ex As Exception
            ' Any failure while reading the style is reported inside the payload, so one bad
            ' control does not stop the whole context from being built.
            Return New With {.failed = True, .message = "Effective appearance could not be read: " & ex.Message}
        End Try
    End Function

    Private Shared Function DescribeCapabilities() As Object
        ' Converts a zero padding through the Padding type converter only to learn the default
        ' padding DPI that is reported in paddingValues.
        Dim emptyPadding As DevExpress.XtraPrinting.PaddingInfo = CType(TypeDescriptor.GetProperties(GetType(XRLabel))("Padding").
            Converter.ConvertFromInvariantString("0, 0, 0, 0"), DevExpress.XtraPrinting.PaddingInfo)
        ' This list fixes which native types appear in nativeTypes and which types are searched
        ' for enum properties.
        Dim controlTypes = New Type() {
            GetType(XRLabel), GetType(XRTable), GetType(XRPanel), GetType(XRLine), GetType(XRPictureBox),
            GetType(XRPageInfo), GetType(XRChart), GetType(TopMarginBand), GetType(BottomMarginBand),
            GetType(ReportHeaderBand), GetType(ReportFooterBand), GetType(PageHeaderBand),
            GetType(PageFooterBand), GetType(DetailBand), GetType(GroupHeaderBand), GetType(GroupFooterBand),
            GetType(DetailReportBand), GetType(SubBand), GetType(XtraReport), GetType(XRSummary),
            GetType(CalculatedField), GetType(XRControlStyle), GetType(FormattingRule),
            GetType(XRTableRow), GetType(XRTableCell), GetType(XRSubreport)}
        ' Collects writable, allowlisted enum properties across all listed types. Grouping by
        ' property name plus full enum type lists a property shared by several types only once.
        Dim enumTypes = controlTypes.SelectMany(Function(nativeType) TypeDescriptor.GetProperties(nativeType) _
            .Cast(Of PropertyDescriptor)()).Where(Function(prop) Not prop.IsReadOnly _
                AndAlso prop.PropertyType.IsEnum AndAlso
                FinishedReportDesignerNativeBuilder.AllowedProperties.Contains(prop.Name)) _
            .GroupBy(Function(prop) prop.Name & ":" & prop.PropertyType.FullName) _
            .Select(Function(group) New With {.propertyName = group.First().Name, .enumType = group.First().PropertyType.Name,
                .values = System.Enum.GetNames(group.First().PropertyType)}).ToArray()
        Dim presentationProperties As Object()
        ' A temporary chart with one line series is created so that chart presentation descriptors
        ' resolve; it is disposed once the values are read.
        Using presentationChart As New XRChart()
            presentationChart.Series.Add(New DevExpress.XtraCharts.Series("Presentation", DevExpress.XtraCharts.ViewType.Line))
            presentationProperties = DescribeChartPresentation(presentationChart)
        End Using
        ' The version is read from the loaded DevExpress reporting assembly at run time.
        Dim reportingVersion As String = GetType(DevExpress.XtraReports.UI.XtraReport).Assembly.
            GetName().Version.ToString()
        Dim verificationCoverage = FinishedReportDesignerValidator.DescribeVerificationCoverage()
        Dim paddingDefinition = New With {.order = "left, right, top, bottom", .dpi = emptyPadding.Dpi}
        ' Finds the Formatting property's type by reflection and lists its writable, allowlisted
        ' properties.
        Dim formattingProperties As String() = TypeDescriptor.GetProperties(
            GetType(DevExpress.XtraReports.UI.FormattingRule).GetProperty("Formatting").PropertyType).Cast(Of PropertyDescriptor)().
            Where(Function(prop) Not prop.IsReadOnly AndAlso FinishedReportDesignerNativeBuilder.AllowedProperties.Contains(prop.Name)).
            Select(Function(prop) prop.Name).ToArray()
        ' Each type lists its writable, allowlisted property names. XtraReport and its subclasses
        ' also get the margin pseudo-properties that DescribeProperties reports for reports.
        Dim nativeTypes = controlTypes.Select(
            Function(nativeType) New With {
                .name = nativeType.Name,
                .writableProperties = TypeDescriptor.GetProperties(nativeType).Cast(Of PropertyDescriptor)().
                    Where(Function(prop) Not prop.IsReadOnly AndAlso FinishedReportDesignerNativeBuilder.AllowedProperties.Contains(prop.Name)).
                    Select(Function(prop) prop.Name).
                    Concat(If(GetType(DevExpress.XtraReports.UI.XtraReport).IsAssignableFrom(nativeType),
                        FinishedReportDesignerNativeBuilder.ReportMarginProperties,
                        Array.Empty(Of String)())).ToArray()}).ToArray()

        ' Only the two point-sorting properties of chart series are described, with their enum
        ' names where they have them.
        Dim chartSortableSeries = TypeDescriptor.GetProperties(GetType(Series)).Cast(Of PropertyDescriptor)().
            Where(Function(prop) Not prop.IsReadOnly AndAlso
                  New String() {"SeriesPointsSorting", "SeriesPointsSortingKey"}.Contains(prop.Name)).
            Select(Function(prop) New With {.name = prop.Name, .propertyType = prop.PropertyType.FullName,
                                            .allowedValues = If(prop.PropertyType.IsEnum,
                                                System.Enum.GetNames(prop.PropertyType), Array.Empty(Of String)())}).ToArray()

        ' The guidance strings are part of the model message; DescribeCapabilityMessage and
        ' CaptureContextPayload both embed this same object.
        Return New With {
            .version = reportingVersion,
            .verificationCoverage = verificationCoverage,
            .paddingValues = paddingDefinition,
            .formattingProperties = formattingProperties,
            .nativeTypes = nativeTypes,
            .marginGuidance = "set_properties on report accepts MarginLeft, MarginRight, " &
                "MarginTop, MarginBottom as nonnegative integers in pageGeometry.unit. These are persistent " &
                "aliases for XtraReport.Margins. Apply before resizing; printableWidth = pageWidth - " &
                "MarginLeft - MarginRight. Do not use printing-time scripts for page margins.",
            .enumProperties = enumTypes,
            .viewTypes = System.Enum.GetNames(GetType(DevExpress.XtraCharts.ViewType)),
            .dateTimeMeasureUnits = System.Enum.GetNames(GetType(DevExpress.XtraCharts.DateTimeMeasureUnit)),
            .chartPresentationProperties = presentationProperties,
            .defaultBooleanValues = System.Enum.GetNames(GetType(DevExpress.Utils.DefaultBoolean)),
            .chartModes = New String() {"native", "scripted_points"},
            .runtimeCompatibility = "# Runtime Compatibility" & ControlChars.CrLf & "## Default targets" & ControlChars.CrLf &
                "- Develop for VDM and QuaneVo by default. runtimeTargets retains those targets across " &
                "edits; desktop-only requires explicit user direction. Desktop rendering does not certify " &
                "server execution." & ControlChars.CrLf & "## Chart strategy" & ControlChars.CrLf &
                "- Prefer native chart bindings, report calculated argument fields, native aggregate " &
                "summaries, current-group chart parameters and matching eligible-row filters. " &
                "pointSortOrder/pointSortKey and series color configure presentation without scripts. " &
                "The legacy scripted_points bridge requires BRATAREX and is unavailable in QuaneVo; use " &
                "native charts or self-contained native report scripts instead. Preserve data binding and " &
                "all calculation semantics.",
            .seriesSortingProperties = chartSortableSeries,
            .chartOrdering = "# Chart Ordering" & ControlChars.CrLf & "## Native series settings" & ControlChars.CrLf &
                "- Use the installed series sorting properties and enum values declared above. Argument " &
                "sorting applies to existing points; it does not change their filters, grain or " &
                "calculations. Numeric/date arguments can be sorted chronologically; formatted text " &
                "arguments may require an explicitly declared semantic order." & ControlChars.CrLf &
                "## Scripted chart integrity" & ControlChars.CrLf &
                "- Preserve the scripted_points recipe comment, payload, canonical OnBeforePrint handler " &
                "identity and bridge invocation. Configure existing series sorting without wrapping or " &
                "replacing that handler. Changes must retain independent point verification and pass " &
                "repeated document builds.",
            .groupedChartLimitation = "On installed 25.2.3, explicit per-series native time grain (UseAxisMeasureUnit=False) in " &
                "current-row-scoped GroupFooterBand charts reproduced repeated source traversal and " &
                "eventual metafile failure. The host rejects that exact combination, not all native " &
                "grouped charts. For QuaneVo, consider a native report calculated argument with the " &
                "exact requested grain and native summary/filter, an appropriate main band, or " &
                "self-contained native scripts. Do not choose the desktop-only scripted_points bridge for " &
                "a QuaneVo target. Display-axis aggregation is not proven equivalent to per-series " &
                "calculations. Existing saved native charts are not rewritten.",
            .scriptedPoints = "Legacy desktop-only CSharp BeforePrint bridge, requiring BRATAREX and " &
                "FinishedReportDesignerChartPoints. It is unavailable in QuaneVo. Existing recipes " &
                "declare SUM/AVERAGE/MIN/MAX over one measure or COUNT(), current-row filters and " &
                "explicit time grain; preserve all semantics when replacing them with native chart " &
                "bindings/calculated arguments/summaries or self-contained report scripts. A new " &
                "scripted_points contract is allowed only for an explicitly desktop-only runtime target. " &
                "Desktop point verification does not establish portability.",
            .sortOrders = System.Enum.GetNames(GetType(DevExpress.XtraReports.UI.XRColumnSortOrder)),
            .summaryFunctions = New String() {"SUM([field])", "AVERAGE([field])", "MIN([field])", "MAX([field])", "COUNT()"},
            .chartParameters = "set_chart_series supports chartParameters (name plus either fieldName relative to dataMember or an existing reportParameterName) and each series filterExpression. A field-bound parameter uses the report's current group row; reference it as ?name in the series filter. Empty chartParameters preserves existing chart parameters."}
    End Function

    ''' <summary>
    ''' Any failure while reading or converting a value gives "", as does Nothing. Conversion uses
    ''' the property's own converter with the invariant culture.
    ''' </summary>
    Private Shared Function PropertyValue(prop As PropertyDescriptor, target As Object) As String
        Try
            Dim value = prop.GetValue(target)
            Return If(value Is Nothing, "", prop.Converter.ConvertToInvariantString(value))
        Catch
            Return ""
        End Try
    End Function

    Friend Shared Function RenderValue(value As Object) As String
        ' Nothing and database nulls both render as the same "<null>" text.
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return "<null>"
        ' Byte arrays are checked before general arrays so binary data is never joined element by
        ' element.
        If TypeOf value Is Byte() Then Return "<binary>"
        If TypeOf value Is Array Then
            ' Other arrays are rendered item by item, recursively, and joined with ", "; for
            ' example, an Integer array holding 1 and 2 renders as "1, 2".
            Return String.Join(", ", CType(value, Array).Cast(Of Object)().Select(Function(item) RenderValue(item)))
        End If
        Dim formattable = TryCast(value, IFormattable)
        ' Formattable values such as numbers and dates use the invariant culture, so 1234.5
        ' renders as "1234.5" whatever the machine's culture; everything else falls back to
        ' ToString.
        Return If(formattable IsNot Nothing, formattable.ToString(Nothing, CultureInfo.InvariantCulture), value.ToString())
    End Function

End Class
