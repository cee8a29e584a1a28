' Captures detached copies of every DataSet or DataTable that a report, its calculated fields,
' formatting rules, parameter lookups, bands, controls, chart series, legacy XRBindings and nested
' subreports are bound to, so that the bindings can later be put back onto a report. Capture walks
' the report tree and copies each distinct source once, and Restore writes those copies back by
' matching the same string keys that SourceObjects produces. ToScriptWorkerState and
' FromScriptWorkerState turn the whole tree into an XML-based state object and back, keeping
' shared references shared. QueryDataFingerprint and Fingerprint hash the captured data so that
' callers can compare two captures without comparing objects.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI

Friend NotInheritable Class FinishedReportDesignerBoundData
    ''' <summary>
    ''' Keyed by the strings from SourceObjects, such as "component:Label1"; a value of Nothing
    ''' records that the component had no data source.
    ''' </summary>
    Public ReadOnly Sources As New Dictionary(Of String, Object)(StringComparer.Ordinal)
    ''' <summary>
    ''' Keyed by XRSubreport.Name; each entry holds its own nested capture, so the structure is
    ''' recursive.
    ''' </summary>
    Public ReadOnly Subreports As New Dictionary(Of String, FinishedReportDesignerBoundSubreport)(StringComparer.Ordinal)

    ''' <summary>
    ''' Copy of the report's root dataset; other entries that point at this same object are what
    ''' RebaseRoot swaps out.
    ''' </summary>
    Private RootCopy As DataSet
    ''' <summary>
    ''' Keyed "controlName|propertyName|dataMember" for each XRBinding whose source was Nothing, a
    ''' DataSet or a DataTable.
    ''' </summary>
    Private ReadOnly LegacySources As New Dictionary(Of String, Object)(StringComparer.Ordinal)
    Private ReadOnly DataMembers As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Friend Function ToScriptWorkerState() As FinishedReportScriptBindingState
        Dim state As New FinishedReportScriptBindingState()
        Dim dataIds As New Dictionary(Of Object, String)(ReferenceEqualityComparer.Instance)
        ' Gives each distinct object (by reference) one id and serializes it once, so keys that
        ' shared a source still share one object after FromScriptWorkerState. Ids are the
        ' dictionary count before insertion: the root gets "0", the next new object "1", and so
        ' on; Nothing maps to "", which FromScriptWorkerState pre-seeds.
        Dim resolveId As Func(Of Object, String) = Function(source)
            Dim id As String = Nothing

            If source Is Nothing Then Return ""
            If dataIds.TryGetValue(source, id) Then Return id
            id = dataIds.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
            dataIds(source) = id
            Using buffer As New MemoryStream()
                Dim snapshot = TryCast(source, DataSet)

                If TypeOf source Is DataSet Then
                    ' DiffGram keeps original and current row versions and row states, which the
                    ' recorded RowStateFilter depends on.
                    snapshot.WriteXml(buffer, XmlWriteMode.DiffGram)
                ElseIf TypeOf source Is DataTable Then
                    ' The table is copied into a fresh DataSet because a table that already
                    ' belongs to a DataSet cannot be added to another.
                    snapshot = New DataSet()
                    snapshot.Tables.Add(DirectCast(source, DataTable).Copy())
                    snapshot.WriteXml(buffer, XmlWriteMode.DiffGram)
                Else
                    Throw New InvalidOperationException("Candidate rendering requires assigned query datasets or tables.")
                End If

                state.Data(id) = New FinishedReportScriptDataState() With {
                    .IsTable = TypeOf source Is DataTable,
                    .Xml = buffer.ToArray(),
                    .Schema = snapshot.GetXmlSchema(),
                    .Views = (If(TypeOf source Is DataSet,
                        DirectCast(source, DataSet).Tables.Cast(Of DataTable)(),
                        New DataTable() {DirectCast(source, DataTable)})).
                        Select(Function(table) New FinishedReportRenderView() With {
                            .Name = table.TableName,
                            .Filter = table.DefaultView.RowFilter,
                            .Sort = table.DefaultView.Sort,
                            .States = CInt(table.DefaultView.RowStateFilter)
                        }).ToList()
                }
            End Using
            Return id
        End Function

        ' The root is resolved first, so when it is not Nothing it always gets id "0".
        state.RootId = resolveId(RootCopy)
        For Each source In Sources
            state.Sources(source.Key) = resolveId(source.Value)
        Next
        For Each source In LegacySources
            state.LegacySources(source.Key) = resolveId(source.Value)
        Next
        For Each source In DataMembers
            state.DataMembers(source.Key) = source.Value
        Next
        For Each source In Subreports
            ' Subreports recurse, giving each child its own id space and data map.
            state.Subreports(source.Key) = New FinishedReportScriptSubreportState() With {
                .Layout = source.Value.Layout,
                .Bindings = source.Value.Bindings.ToScriptWorkerState()
            }
        Next
        Return state
    End Function

    Friend Shared Function FromScriptWorkerState(state As FinishedReportScriptBindingState) As FinishedReportDesignerBoundData
        ' The "" entry maps back the id that resolveId gives to Nothing.
        Dim data As New Dictionary(Of String, Object)(StringComparer.Ordinal) From {{"", Nothing}}

        For Each entry In state.Data
            Using buffer As New MemoryStream(entry.Value.Xml, writable:=False),
                reader = XmlReader.Create(buffer, New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
                Dim loaded As New DataSet()

                Using schemaReader = XmlReader.Create(New StringReader(entry.Value.Schema), New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
                    ' Schema must be read before the DiffGram data, in this order.
                    loaded.ReadXmlSchema(schemaReader)
                End Using
                loaded.ReadXml(reader, XmlReadMode.DiffGram)
                For Each view In entry.Value.Views
                    ' A table entry was written as a one-table DataSet, so Tables(0) is that
                    ' table; otherwise views are matched by table name.
                    With If(entry.Value.IsTable, loaded.Tables(0), loaded.Tables(view.Name))
                        .DefaultView.RowStateFilter = CType(view.States, DataViewRowState)
                        .DefaultView.RowFilter = view.Filter
                        .DefaultView.Sort = view.Sort
                    End With
                Next
                ' Tables are handed back as the DataTable itself, still inside the new DataSet, so
                ' callers see the same kind of object that was captured.
                data(entry.Key) = If(entry.Value.IsTable, DirectCast(loaded.Tables(0), Object), loaded)
            End Using
        Next

        Dim result As New FinishedReportDesignerBoundData() With {
            .RootCopy = DirectCast(data(state.RootId), DataSet)
        }
        For Each source In state.Sources
            result.Sources(source.Key) = data(source.Value)
        Next
        For Each source In state.LegacySources
            result.LegacySources(source.Key) = data(source.Value)
        Next
        For Each source In state.DataMembers
            result.DataMembers(source.Key) = source.Value
        Next
        For Each source In state.Subreports
            ' The child's RootCopy is used both as Data and inside Bindings, so the two stay the
            ' same object, as they are after Capture.
            Dim child = FromScriptWorkerState(source.Value.Bindings)
            result.Subreports(source.Key) = New FinishedReportDesignerBoundSubreport() With {
                .Layout = source.Value.Layout,
                .Data = child.RootCopy,
                .Bindings = child
            }
        Next
        Return result
    End Function

    Friend Function ScriptWorkerRootData() As DataSet
        ' After FromScriptWorkerState this is the deserialized root, not the object that was
        ' captured.
        Return RootCopy
    End Function

    ''' <summary>
    ''' Hashes bindings, sharing and query data but not subreport layouts. Entries from both
    ''' dictionaries are merged and sorted ordinally, so dictionary order does not change the
    ''' result.
    ''' </summary>
    Friend Function QueryDataFingerprint() As String
        Using hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            Dim dataIds As New Dictionary(Of Object, String)(ReferenceEqualityComparer.Instance)
            Dim hashedData As New HashSet(Of Object)(ReferenceEqualityComparer.Instance)
            For Each source In Sources.Concat(LegacySources).OrderBy(Function(value) value.Key, StringComparer.Ordinal)
                Dim dataId = "null"

                ' Ids are local to this call: for example, if "a" and "b" both point at one
                ' DataSet, both hash with id "0" and its contents are hashed once, which tells
                ' sharing apart from two equal copies.
                If source.Value IsNot Nothing AndAlso Not dataIds.TryGetValue(source.Value, dataId) Then
                    dataId = dataIds.Count.ToString()
                    dataIds.Add(source.Value, dataId)
                End If
                hash.AppendData(Encoding.UTF8.GetBytes($"{source.Key}|{dataId}|{DataMembers.GetValueOrDefault(source.Key)}"))
                ' HashSet.Add returns False for an object already hashed, which skips its
                ' contents.
                If source.Value IsNot Nothing AndAlso hashedData.Add(source.Value) Then
                    Using buffer As New MemoryStream()
                        If TypeOf source.Value Is DataSet Then DirectCast(source.Value, DataSet).WriteXml(buffer, XmlWriteMode.WriteSchema)
                        If TypeOf source.Value Is DataTable Then FinishedReportDesignerContextService.WriteTableSnapshot(DirectCast(source.Value, DataTable), buffer)
                        hash.AppendData(buffer.ToArray())
                    End Using
                    For Each table In (If(TypeOf source.Value Is DataSet, DirectCast(source.Value, DataSet).Tables.Cast(Of DataTable)(), New DataTable() {DirectCast(source.Value, DataTable)}))
                        ' View settings change the rows a report sees, so they are part of the
                        ' hash.
                        hash.AppendData(Encoding.UTF8.GetBytes($"{table.TableName}|{table.DefaultView.RowFilter}|{table.DefaultView.Sort}|{table.DefaultView.RowStateFilter}"))
                    Next
                End If
            Next
            For Each child In Subreports.OrderBy(Function(value) value.Key, StringComparer.Ordinal)
                ' Each child contributes its key and its own recursive fingerprint.
                hash.AppendData(Encoding.UTF8.GetBytes(child.Key & child.Value.Bindings.QueryDataFingerprint()))
            Next
            Return Net48.ToHexString(hash.GetHashAndReset())
        End Using
    End Function

    Friend Shared Function Capture(report As XtraReport, rootData As DataSet, copiedRoot As DataSet) As FinishedReportDesignerBoundData
        ' A new ancestor set per call; CaptureTree uses it to detect a report that contains
        ' itself.
        Return CaptureTree(report, rootData, copiedRoot, New HashSet(Of XtraReport)(ReferenceEqualityComparer.Instance))
    End Function

    Private Shared Function CaptureTree(report As XtraReport, rootData As DataSet, copiedRoot As DataSet, ancestors As HashSet(Of XtraReport)) As FinishedReportDesignerBoundData
        ' Only the current chain of ancestors is tracked (Finally removes the report), so sibling
        ' subreports may share a report without being called cyclic.
        If Not ancestors.Add(report) Then Throw New InvalidOperationException("The existing subreport hierarchy is cyclic.")
        Try
            Dim result As New FinishedReportDesignerBoundData() With {.RootCopy = copiedRoot}
            ' Seeding with rootData makes any component bound to the report's own dataset point at
            ' copiedRoot instead of at a second copy.
            Dim copied As New Dictionary(Of Object, Object)(ReferenceEqualityComparer.Instance) From {{rootData, copiedRoot}}

            For Each source In SourceObjects(report)
                Dim property_ = TypeDescriptor.GetProperties(source.Value).Find("DataSource", False)

                ' Objects whose DataSource is missing or read-only are skipped entirely, since
                ' Restore could not set them.
                If property_ IsNot Nothing AndAlso Not property_.IsReadOnly Then
                    Dim dataMember = TypeDescriptor.GetProperties(source.Value).Find("DataMember", False)

                    ' DataMember is recorded even when the source is Nothing, so Restore can put
                    ' it back on its own.
                    If dataMember IsNot Nothing Then result.DataMembers(source.Key) = CStr(dataMember.GetValue(source.Value))
                    Dim value = property_.GetValue(source.Value)
                    If value Is Nothing Then
                        result.Sources(source.Key) = Nothing
                    Else
                        Dim copy As Object = Nothing

                        ' Each distinct source is copied once, so components that shared a source
                        ' still share its copy.
                        If Not copied.TryGetValue(value, copy) Then
                            If TypeOf value Is DataSet Then
                                copy = DirectCast(value, DataSet).Copy()
                            ElseIf TypeOf value Is DataTable Then
                                copy = DirectCast(value, DataTable).Copy()
                            Else
                                Throw New InvalidOperationException($"Component '{source.Key}' uses a source outside the current bound query data. Its binding must be retained through the existing Finished Reports workflow.")
                            End If
                            copied(value) = copy
                        End If
                        result.Sources(source.Key) = copy
                    End If
                End If
            Next

            For Each control In FinishedReportDesignerNativeBuilder.AllControls(report)
                For Each binding As XRBinding In control.DataBindings
                    Dim source = binding.DataSource

                    ' Legacy bindings to other kinds of source are left out without an error,
                    ' unlike component data sources above.
                    If source Is Nothing OrElse TypeOf source Is DataSet OrElse TypeOf source Is DataTable Then
                        Dim copy As Object = Nothing

                        If source IsNot Nothing AndAlso Not copied.TryGetValue(source, copy) Then
                            copy = If(TypeOf source Is DataSet, CObj(DirectCast(source, DataSet).Copy()), DirectCast(source, DataTable).Copy())
                            copied(source) = copy
                        End If
                        ' A Nothing source is stored as Nothing, which Restore will set back onto
                        ' the rebuilt binding.
                        result.LegacySources($"{control.Name}|{binding.PropertyName}|{binding.DataMember}") = copy
                    End If
                Next
            Next

            For Each subreport In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRSubreport)()
                If subreport.ReportSource Is Nothing Then Continue For

                Dim childReport = subreport.ReportSource
                ' A subreport must have a DataSet as its data source; it becomes the child's root.
                Dim childSource = TryCast(childReport.DataSource, DataSet)

                If childSource Is Nothing Then Throw New InvalidOperationException($"Subreport '{subreport.Name}' needs its existing bound dataset before Bridgit can preserve it.")
                Dim childCopy = childSource.Copy()
                ' Recursing with childSource as rootData seeds the child's copy map, so child
                ' components bound to it share childCopy.
                Dim childBindings = CaptureTree(childReport, childSource, childCopy, ancestors)

                result.Subreports(subreport.Name) = New FinishedReportDesignerBoundSubreport() With {
                    .Layout = FinishedReportDesignerContextService.ExportLayout(childReport),
                    .Data = childCopy,
                    .Bindings = childBindings
                }
            Next

            Return result
        Finally
            ancestors.Remove(report)
        End Try
    End Function

    ''' <summary>
    ''' Unlike QueryDataFingerprint this hashes subreport layout bytes, but not DataMembers, view
    ''' settings or sharing ids, and hashes a shared source's contents once per key. A Nothing
    ''' source adds only its key.
    ''' </summary>
    Friend Function Fingerprint() As String
        Using hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            For Each source In Sources.Concat(LegacySources).OrderBy(Function(value) value.Key, StringComparer.Ordinal)
                hash.AppendData(Encoding.UTF8.GetBytes(source.Key))
                Using buffer As New MemoryStream()
                    If TypeOf source.Value Is DataSet Then DirectCast(source.Value, DataSet).WriteXml(buffer, XmlWriteMode.WriteSchema)
                    If TypeOf source.Value Is DataTable Then FinishedReportDesignerContextService.WriteTableSnapshot(DirectCast(source.Value, DataTable), buffer)
                    hash.AppendData(buffer.ToArray())
                End Using
            Next
            For Each child In Subreports.OrderBy(Function(value) value.Key, StringComparer.Ordinal)
                hash.AppendData(Encoding.UTF8.GetBytes(child.Key & child.Value.Bindings.Fingerprint()))
                hash.AppendData(child.Value.Layout)
            Next
            Return Net48.ToHexString(hash.GetHashAndReset())
        End Using
    End Function

    ''' <summary>
    ''' Returns a new capture rooted at currentData: entries that pointed at the old root now point
    ''' at currentData, while all other copies and the Subreports entries are shared with this
    ''' instance, not copied.
    ''' </summary>
    Friend Function RebaseRoot(currentData As DataSet) As FinishedReportDesignerBoundData
        Dim result As New FinishedReportDesignerBoundData() With {.RootCopy = currentData}

        For Each source In Sources
            result.Sources(source.Key) = If(ReferenceEquals(source.Value, RootCopy), currentData, source.Value)
        Next
        For Each source In Subreports
            result.Subreports(source.Key) = source.Value
        Next
        For Each source In LegacySources
            result.LegacySources(source.Key) = If(ReferenceEquals(source.Value, RootCopy), currentData, source.Value)
        Next
        For Each source In DataMembers
            result.DataMembers(source.Key) = source.Value
        Next
        Return result
    End Function

    Friend Sub Restore(report As XtraReport)
        ' Only keys found in Sources are touched, so components added after Capture keep whatever
        ' binding they have.
        For Each source In SourceObjects(report)
            Dim value As Object = Nothing

            If Sources.TryGetValue(source.Key, value) Then
                Dim property_ = TypeDescriptor.GetProperties(source.Value).Find("DataSource", False)
                Dim dataMember As String = Nothing

                If property_ IsNot Nothing AndAlso Not property_.IsReadOnly Then property_.SetValue(source.Value, value)
                If DataMembers.TryGetValue(source.Key, dataMember) Then
                    Dim dataMemberProperty = TypeDescriptor.GetProperties(source.Value).Find("DataMember", False)

                    If dataMemberProperty IsNot Nothing AndAlso Not dataMemberProperty.IsReadOnly Then dataMemberProperty.SetValue(source.Value, dataMember)
                End If
            End If
        Next

        For Each control In FinishedReportDesignerNativeBuilder.AllControls(report)
            ' ToList takes a snapshot because the loop removes and adds bindings on the same
            ' collection.
            For Each binding As XRBinding In control.DataBindings.Cast(Of XRBinding)().ToList()
                Dim value As Object = Nothing

                If LegacySources.TryGetValue($"{control.Name}|{binding.PropertyName}|{binding.DataMember}", value) Then
                    ' The binding is replaced with one pointing at the stored copy, keeping its
                    ' property name, data member and format string.
                    control.DataBindings.Remove(binding)
                    control.DataBindings.Add(New XRBinding(binding.PropertyName, value, binding.DataMember, binding.FormatString))
                End If
            Next
        Next

        For Each subreport In FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRSubreport)()
            Dim child As FinishedReportDesignerBoundSubreport = Nothing

            ' Subreports not in Subreports keep their current ReportSource.
            If Subreports.TryGetValue(subreport.Name, child) Then subreport.ReportSource = FinishedReportDesignerNativeBuilder.CloneReport(child.Layout, child.Data, child.Bindings)
        Next
    End Sub

    ''' <summary>
    ''' Capture and Restore both match on these keys, so a key's format or prefix must stay
    ''' identical between them; names that repeat within one prefix would map to one key.
    ''' </summary>
    Friend Shared Iterator Function SourceObjects(report As XtraReport) As IEnumerable(Of KeyValuePair(Of String, Object))
        Yield New KeyValuePair(Of String, Object)("report", report)
        For Each value In report.CalculatedFields
            Yield New KeyValuePair(Of String, Object)($"calculated:{value.Name}", value)
        Next
        For Each value In report.FormattingRuleSheet
            Yield New KeyValuePair(Of String, Object)($"formatting:{value.Name}", value)
        Next
        For Each value In report.Parameters
            ' Parameters without lookup settings have no data source to capture.
            If value.LookUpSettings IsNot Nothing Then Yield New KeyValuePair(Of String, Object)($"lookup:{value.Name}", value.LookUpSettings)
        Next
        ' Bands come before controls; every one is yielded under the "component:" prefix.
        For Each component In FinishedReportDesignerNativeBuilder.AllBands(report).Cast(Of XRControl)().Concat(FinishedReportDesignerNativeBuilder.AllControls(report))
            Yield New KeyValuePair(Of String, Object)($"component:{component.Name}", component)
            Dim chart As XRChart = TryCast(component, XRChart)

            If chart IsNot Nothing Then
                ' Chart series carry their own data source and are keyed by both chart name and
                ' series name.
                For index = 0 To chart.Series.Count - 1
                    Yield New KeyValuePair(Of String, Object)($"series:{component.Name}:{chart.Series(index).Name}", chart.Series(index))
                Next
            End If
        Next
    End Function

End Class
