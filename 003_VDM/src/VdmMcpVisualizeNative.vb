' Builds, checks and stores native dashboard layouts that always draw their rows from one
' in-memory object source named Detail. EmptyLayout and ExampleLayout produce XML through
' SaveLayout, and Load turns proposed XML back into a Dashboard bound to a DataTable only after
' strict structural checks. ExtractLayout and SaveView share one line format for view files, in
' which blocks are fenced by "!!StartX!!" and "!!EndX!!" markers. The dashboard XML lives in the
' VisualizeData block. SaveView builds the whole file in a staging folder and then moves it into
' place without overwriting. Because of Option Compare Text, the = and <> string comparisons here
' ignore case, for example the Detail name check and the end-marker match.
Option Compare Text

Imports System.ComponentModel
Imports System.Xml
Imports DevExpress.DashboardCommon
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpVisualizeNative
    ''' <summary>
    ''' These are the local names allowed directly under Items. The set is ordinal, so "chart" is
    ''' rejected while "Chart" passes.
    ''' </summary>
    Private Shared ReadOnly supportedItems As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal) From {
        "Chart", "ScatterChart", "Grid", "Pivot", "Card", "Gauge", "Pie", "Treemap", "ComboBox", "ListBox", "TreeView", "DateFilter", "RangeFilter", "TextBox", "Group", "TabContainer"}

    ''' <summary>
    ''' The source name and ComponentName set here are exactly the values Load requires, so changing
    ''' them makes Load(EmptyLayout()) in ExampleLayout fail.
    ''' </summary>
    Friend Shared Function EmptyLayout() As String
        Using dashboard = New Dashboard()
            dashboard.Title.Text = "MCP Visualize"
            dashboard.DataSources.Add(New DashboardObjectDataSource() With {.Name = "Detail", .ComponentName = "dashboardObjectDataSource1"})
            Return SaveLayout(dashboard)
        End Using
    End Function

    ''' <summary>
    ''' Serializes into memory, decodes the bytes as UTF-8 and passes the text through the
    ''' sanitizer. An empty sanitized result is treated as a failure rather than returned.
    ''' </summary>
    Friend Shared Function SaveLayout(dashboard As Dashboard) As String
        Using stream = New IO.MemoryStream()
            dashboard.SaveToXml(stream)
            Dim result = VisualizeDesignerBridgitGuidance.SanitizeDashboardXmlForModel(Text.Encoding.UTF8.GetString(stream.ToArray()))
            If result.Length = 0 Then Throw New McpException("The native dashboard could not be serialized without source rows.")
            Return result
        End Using
    End Function

    Friend Shared Function Load(xml As String, table As DataTable) As Dashboard
        ' The 48000 limit is enforced twice: once here on the raw string, and again by the reader
        ' setting below while parsing.
        If String.IsNullOrWhiteSpace(xml) OrElse xml.Length > 48000 Then
            Throw New McpException("The native dashboard exceeds this adapter's 48000 character limit.")
        End If
        Dim readerSettings = New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = 48000L
        }
        Dim document As XDocument
        Using textReader = New System.IO.StringReader(xml), reader = XmlReader.Create(textReader, readerSettings)
            document = XDocument.Load(reader)
        End Using
        ' The root is compared as an XName, so a Dashboard root in any namespace fails this check.
        If document.Root Is Nothing OrElse document.Root.Name <> XName.Get("Dashboard") Then
            Throw New McpException("dashboard_xml must have a native Dashboard root without XML namespaces.")
        End If
        ' The null-conditional operators leave these arrays as Nothing when the DataSources or
        ' Items section is absent.
        Dim usedSources() As XElement = document.Root.Element("DataSources")?.Elements().ToArray()
        Dim items() As XElement = document.Root.Element("Items")?.Elements().ToArray()
        ' Requires exactly one DataSources section, exactly one ObjectDataSource anywhere, and at
        ' most one Items section. Any other element whose name ends in "DataSource", such as
        ' SqlDataSource, is rejected, while "DataSources" itself passes because it ends in "s".
        If document.Root.Elements("DataSources").Count() <> 1 OrElse
               document.Descendants("ObjectDataSource").Count() <> 1 OrElse
               document.Root.Elements("Items").Count() > 1 OrElse
               document.Descendants().Any(Function(element) element.Name.LocalName.EndsWith("DataSource", StringComparison.Ordinal) AndAlso element.Name.LocalName <> "ObjectDataSource") Then
            Throw New McpException("Use exactly one native object-source declaration; duplicate sections and additional source types are unavailable.")
        End If
        ' A missing DataMember attribute reads as Nothing, which counts as empty and passes.
        If usedSources Is Nothing OrElse usedSources.Length <> 1 OrElse usedSources(0).Name <> XName.Get("ObjectDataSource") OrElse CStr(usedSources(0).Attribute("Name")) <> "Detail" OrElse CStr(usedSources(0).Attribute("ComponentName")) <> "dashboardObjectDataSource1" OrElse Not String.IsNullOrEmpty(CStr(usedSources(0).Attribute("DataMember"))) Then
            Throw New McpException("Retain the single native Detail ObjectDataSource and its original ComponentName/empty DataMember. External sources are unavailable.")
        End If
        Dim allowedAttributes = New HashSet(Of String)(StringComparer.Ordinal) From {"Name", "ComponentName", "DataMember"}
        ' Only the three identity attributes are accepted. Children may be CalculatedFields with
        ' any content, or a Filter that holds only text, with no child elements or attributes.
        If usedSources(0).Attributes().Any(Function(attribute) Not allowedAttributes.Contains(attribute.Name.LocalName)) OrElse usedSources(0).Elements().Any(Function(element) element.Name.LocalName <> "CalculatedFields" AndAlso (element.Name.LocalName <> "Filter" OrElse element.HasElements OrElse element.HasAttributes)) Then
            Throw New McpException("The object source may contain only native identity attributes, a scalar Filter and calculated fields, without serialized data or loader settings.")
        End If
        For Each element In document.Descendants()
            Dim name = element.Name.LocalName
            ' Every element is scanned. Names containing Script, Connection or CustomItem are
            ' rejected in any casing, as are attributes such as ConnectionName.
            If element.Name.NamespaceName <> "" OrElse name = "DataSource" OrElse name.Contains("Script", StringComparison.OrdinalIgnoreCase) OrElse name.Contains("Connection", StringComparison.OrdinalIgnoreCase) OrElse name.Contains("CustomItem", StringComparison.OrdinalIgnoreCase) OrElse element.Attributes().Any(Function(attribute) attribute.Name.LocalName.Contains("Connection", StringComparison.OrdinalIgnoreCase) OrElse attribute.Name.LocalName.Contains("Script", StringComparison.OrdinalIgnoreCase)) Then
                Throw New McpException("Serialized source payloads, external connections, scripts and custom extensions are unavailable in MCP Visualize.")
            End If
        Next
        ' Only direct children of Items are counted and name-checked here.
        If items IsNot Nothing AndAlso (items.Length > 24 OrElse items.Any(Function(item) Not supportedItems.Contains(item.Name.LocalName))) Then
            Throw New McpException("Use at most 24 standard supported dashboard items. Maps, images and custom items are unavailable in this adapter.")
        End If
        If document.Descendants("Page").Count() > 8 Then
            Throw New McpException("Use at most 8 native tab pages per dashboard.")
        End If
        ' Bindable fields are the table's column names plus the declared calculated field names,
        ' compared ordinally, so case must match exactly.
        Dim availableFields = New HashSet(Of String)(table.Columns.Cast(Of DataColumn)().[Select](Function(column) column.ColumnName), StringComparer.Ordinal)
        For Each field In usedSources(0).Descendants("CalculatedField")
            availableFields.Add(CStr(field.Attribute("Name")))
        Next
        ' This case-insensitive copy is used only for the DefaultId conflict test. For example, a
        ' column "Amount" and a DefaultId "amount" conflict.
        Dim sourceAndCalculatedFields = New HashSet(Of String)(availableFields, StringComparer.OrdinalIgnoreCase)
        For Each item In If(items, Array.Empty(Of XElement)())
            ' The set is fresh for each item, so two different items may reuse the same DefaultId,
            ' such as DataItem0.
            Dim definedDataItems = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each dataItem In item.Elements("DataItems").Elements()
                Dim defaultId = CStr(dataItem.Attribute("DefaultId"))
                If String.IsNullOrWhiteSpace(defaultId) OrElse Not definedDataItems.Add(defaultId) Then
                    Throw New McpException("Every declared data item needs a nonempty DefaultId unique within its dashboard item.")
                End If
                If sourceAndCalculatedFields.Contains(defaultId) Then
                    Throw New McpException($"Data-item DefaultId '{defaultId}' conflicts with a source/calculated field name. Use distinct IDs such as DataItem0 and update their references within that item; the previous revision is retained.")
                End If
            Next
        Next
        ' Every nonempty DataMember attribute anywhere in the document must name a known field
        ' exactly. The object source's empty DataMember is skipped.
        For Each field In document.Descendants().Attributes("DataMember")
            If field.Value.Length > 0 AndAlso Not availableFields.Contains(field.Value) Then
                Throw New McpException($"Unknown native field binding: {field.Value}")
            End If
        Next
        Dim result = New Dashboard()
        Try
            ' Deserialization reads the original string, not the parsed XDocument, so everything
            ' checked above is exactly what the dashboard loads.
            Using sourceStream = New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(xml))
                result.LoadFromXml(sourceStream)
            End Using
            ' The source count and type are checked again on the loaded object model before rows
            ' are attached.
            If result.DataSources.Count <> 1 OrElse Not TypeOf result.DataSources(0) Is DashboardObjectDataSource Then Throw New McpException("Dashboard sources changed during native deserialization.")
            Dim source = DirectCast(result.DataSources(0), DashboardObjectDataSource)
            ' Rows come only from the supplied table; the XML never carries data.
            source.DataSource = table
            ' For example, a document with no Items section must load zero items.
            If result.Items.Count <> If(items?.Length, 0) Then Throw New McpException("Native deserialization did not retain every proposed item.")
            ' One case-insensitive set is shared by items and tab pages, so an item "tab1" and a
            ' page "Tab1" collide.
            Dim componentIds = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item In result.Items
                If String.IsNullOrWhiteSpace(item.ComponentName) OrElse Not componentIds.Add(item.ComponentName) Then Throw New McpException("Every dashboard item requires a unique ComponentName.")
                Dim dataItem = TryCast(item, DataDashboardItem)
                ' A data-bound item must reference this exact source instance, not just a source
                ' with the same name.
                If dataItem IsNot Nothing AndAlso (dataItem.DataSource IsNot source OrElse Not String.IsNullOrEmpty(dataItem.DataMember)) Then
                    Throw New McpException("Every data item must bind to the supplied Detail source with an empty DataMember.")
                End If
            Next
            For Each page In result.Items.OfType(Of TabContainerDashboardItem)().SelectMany(Function(container) container.TabPages)
                If String.IsNullOrWhiteSpace(page.ComponentName) OrElse Not componentIds.Add(page.ComponentName) Then Throw New McpException("Tab pages and items require distinct ComponentName values.")
            Next
            Return result
        Catch
            CType(result, IComponent).Dispose()
            Throw
        End Try
    End Function

    Friend Shared Function ExampleLayout(table As DataTable, Optional withTabs As Boolean = False) As String
        ' Starts from the validated empty layout, so the Detail source is already bound to the
        ' table.
        Using dashboard = Load(EmptyLayout(), table)
            Dim source = dashboard.DataSources(0)
            Dim grid = New GridDashboardItem() With {.ComponentName = "grid1", .Name = "Details", .DataSource = source}

            ' At most the first six columns become grid columns. For example, Region(String)
            ' becomes a dimension and Sales(Double) becomes a Sum measure.
            For Each column In table.Columns.Cast(Of DataColumn)().Take(6)
                If IsNumericType(column.DataType) Then
                    grid.Columns.Add(New GridMeasureColumn(New Measure(column.ColumnName, SummaryType.Sum)))
                Else
                    grid.Columns.Add(New GridDimensionColumn(New Dimension(column.ColumnName)))
                End If
            Next

            dashboard.Items.Add(grid)

            ' The weights 50, 20 and 30 fill the horizontal group of 100. A card is added only
            ' when a numeric column exists, and a chart only when a non-numeric column also
            ' exists.
            Dim rows As New List(Of DashboardLayoutNode) From {New DashboardLayoutItem(grid, 50R)}
            Dim measure = table.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(column) IsNumericType(column.DataType))
            Dim dimension = table.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(column) Not IsNumericType(column.DataType))
            If measure IsNot Nothing Then
                Dim card = New CardDashboardItem() With {.ComponentName = "card1", .Name = "Summary", .DataSource = source}
                card.Cards.Add(New Card(New Measure(measure.ColumnName, SummaryType.Sum)))
                dashboard.Items.Add(card)
                rows.Add(New DashboardLayoutItem(card, 20R))

                If dimension IsNot Nothing Then
                    Dim chart = New ChartDashboardItem() With {.ComponentName = "chart1", .Name = $"Summary by {dimension.ColumnName}", .DataSource = source}
                    chart.Arguments.Add(New Dimension(dimension.ColumnName))
                    Dim pane = New ChartPane()
                    pane.Series.Add(New SimpleSeries(SimpleSeriesType.Bar) With {.Value = New Measure(measure.ColumnName, SummaryType.Sum)})
                    chart.Panes.Add(pane)
                    dashboard.Items.Add(chart)
                    rows.Add(New DashboardLayoutItem(chart, 30R))
                End If
            End If

            dashboard.LayoutRoot = New DashboardLayoutGroup(DashboardLayoutGroupOrientation.Horizontal, 100R, rows.ToArray())

            If withTabs Then
                Dim tabContainer = New TabContainerDashboardItem() With {.ComponentName = "tabs1", .Name = "Dashboard pages"}
                dashboard.Items.Add(tabContainer)

                Dim detailsPage = tabContainer.CreateTabPage()
                detailsPage.Name = "Details"
                detailsPage.ComponentName = "detailsPage"
                detailsPage.Add(grid)

                Dim summaryPage = tabContainer.CreateTabPage()
                summaryPage.Name = "Summary"
                summaryPage.ComponentName = "summaryPage"
                ' ToArray takes a snapshot of the items before pages are changed. Every item
                ' except the grid and the container goes to the Summary page.
                For Each item In dashboard.Items.Where(Function(candidate) candidate IsNot grid AndAlso Not Object.ReferenceEquals(candidate, tabContainer)).ToArray()
                    summaryPage.Add(item)
                Next
                ' Runs after both pages are filled, replacing the horizontal group assigned
                ' earlier.
                dashboard.RebuildLayout()
            End If

            Return SaveLayout(dashboard)
        End Using
    End Function

    ''' <summary>
    ''' Only exact type matches count. SByte, unsigned integers and other types fall through and
    ''' become dimensions in ExampleLayout.
    ''' </summary>
    Private Shared Function IsNumericType(type As Type) As Boolean
        Return {GetType(Byte), GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double), GetType(Decimal)}.Contains(type)
    End Function

    ''' <summary>
    ''' Returns the body of the single VisualizeData block joined with CRLF, or Nothing when the
    ''' block is absent. Lines inside other fenced blocks are skipped until their end marker.
    ''' </summary>
    Friend Shared Function ExtractLayout(lines() As String) As String
        Dim payload = New List(Of String)()
        Dim endDelimiter As String = Nothing
        Dim collectingPayload = False
        Dim foundPayload = False

        For Each line In lines
            ' While inside a block, start markers are ignored, so a block nested in another block
            ' is never recognized.
            If endDelimiter IsNot Nothing Then
                If line = endDelimiter Then
                    endDelimiter = Nothing
                    collectingPayload = False
                ElseIf collectingPayload Then
                    payload.Add(line)
                End If

                Continue For
            End If

            Dim parts = line.Split({"!!"}, StringSplitOptions.None)

            ' For example, "!!StartVisualizeData!!" splits into {"", "StartVisualizeData", ""}.
            ' Only the second and third parts are tested, and the end marker becomes
            ' "!!EndVisualizeData!!".
            If parts.Length >= 3 AndAlso parts(1).StartsWith("Start", StringComparison.Ordinal) AndAlso parts(2) = "" Then
                endDelimiter = $"!!End{parts(1).Substring(5)}!!"
                collectingPayload = parts(1) = "StartVisualizeData"

                If collectingPayload Then
                    If foundPayload Then Throw New McpException("The source view contains duplicate Visualize blocks.")
                    foundPayload = True
                End If
            End If
        Next

        If Not foundPayload Then Return Nothing
        Return String.Join(vbCrLf, payload)
    End Function

    ''' <summary>
    ''' Writes a new view file with the given XML as its VisualizeData block. It either starts a
    ''' fresh query view or copies a parent view, and returns a summary of the saved file.
    ''' </summary>
    Friend Shared Function SaveView(root As String, version As String, name As String, connectionId As String, query As VdmMcpViewDocument, parent As VdmMcpNativeViewDocument, xml As String, token As System.Threading.CancellationToken) As Object
        Dim path = VdmMcpQueryViewStore.ResolvePath(root, name)
        IO.Directory.CreateDirectory(root)
        ' The unique staging folder under root keeps partial files away from the final path until
        ' the move.
        Dim staging = IO.Path.Combine(IO.Path.GetFullPath(root), ".visualize-" & Guid.NewGuid().ToString("N"))
        Dim tempPath = IO.Path.Combine(staging, IO.Path.GetFileName(path))
        Try
            If parent Is Nothing Then
                ' A fresh view is written into staging by the query store under the target file
                ' name, and the block is then appended to it.
                VdmMcpQueryViewStore.Save(staging, connectionId, Nothing, IO.Path.GetFileName(path), version, token, query.Queries, query.Parameters)
            Else
                IO.Directory.CreateDirectory(staging)
                Dim lines = New List(Of String)()
                Dim endDelimiter As String = Nothing
                Dim collectingPayload = False
                ' Parent lines are copied except the old VisualizeData block, including both of
                ' its markers. Other blocks are kept with their markers: their start marker passes
                ' the check below and their end marker is added before the state resets.
                For Each line In parent.Lines
                    If endDelimiter IsNot Nothing Then
                        If Not collectingPayload Then lines.Add(line)
                        If line = endDelimiter Then
                            endDelimiter = Nothing
                            collectingPayload = False
                        End If
                        Continue For
                    End If

                    Dim parts = line.Split({"!!"}, StringSplitOptions.None)
                    If parts.Length >= 3 AndAlso parts(1).StartsWith("Start", StringComparison.Ordinal) AndAlso parts(2) = "" Then
                        endDelimiter = $"!!End{parts(1).Substring(5)}!!"
                        collectingPayload = parts(1) = "StartVisualizeData"
                    End If

                    If Not collectingPayload Then lines.Add(line)
                Next
                IO.File.WriteAllLines(tempPath, lines, New Text.UTF8Encoding(False))
            End If
            ' A "!!" inside the XML could later be read as a marker by ExtractLayout, so it is
            ' refused before the block is appended.
            If xml.Contains("!!", StringComparison.Ordinal) Then Throw New McpException("Dashboard XML contains a reserved native file delimiter.")
            ' Opened in append mode, so the block goes after whatever the previous branch wrote.
            Using writer = New IO.StreamWriter(tempPath, True, New Text.UTF8Encoding(False))
                writer.WriteLine("!!StartVisualizeData!!")
                writer.WriteLine(xml)
                writer.WriteLine("!!EndVisualizeData!!")
            End Using
            ' The size is measured on the complete file, which is 16777216 bytes, or 16 MiB, at
            ' most.
            If New IO.FileInfo(tempPath).Length > 16777216L Then Throw New McpException("The complete view exceeds the 16 MiB native file limit.")
            token.ThrowIfCancellationRequested()
            Try
                ' Passing False means an existing target is never replaced. Only an IOException
                ' that occurs while the target exists is turned into the name-clash message; other
                ' IO errors propagate.
                Net48.Move(tempPath, path, False)
            Catch exception As IO.IOException When IO.File.Exists(path)
                Throw New McpException("A view with that name already exists. Choose a new view_name; existing files are never overwritten.")
            End Try
            ' Overwritten is always False because a clash throws instead.
            Return New With {
                .ViewName = IO.Path.GetFileName(path),
                .FilePath = path,
                .ConnectionId = connectionId,
                .Saved = True,
                .FromParent = parent IsNot Nothing,
                .Overwritten = False
            }
        Finally
            ' After a successful move the temp file is gone, so the staging folder is empty, which
            ' the non-recursive delete needs.
            If IO.File.Exists(tempPath) Then IO.File.Delete(tempPath)
            If IO.Directory.Exists(staging) Then IO.Directory.Delete(staging)
        End Try
    End Function
End Class
