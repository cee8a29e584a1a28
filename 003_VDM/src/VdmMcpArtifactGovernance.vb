' Compares two serialized artifact snapshots and returns a capped change list. Job artifacts are
' parsed as scheduler documents: their top-level records, views and per-view executions are paired
' by position and checked field by field against a scheduler catalog. Any other kind is split into
' "!!"-delimited sections, and each section's line list is compared as a whole. Only Boolean,
' integer and defined enum values reach the output; other differences show as flags or counts.
' Option Compare Text makes every plain = string test here case-insensitive, including the kind
' check and the block-end match.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Carries an artifact request's parameters; Limit is 50 unless set, and the other members keep
''' their type defaults.
''' </summary>
Friend NotInheritable Class VdmMcpArtifactRequest
    Friend Property ConnectionId As String
    Friend Property ArtifactKind As String
    Friend Property ArtifactName As String
    Friend Property ExpectedRevision As String
    Friend Property ExpectedSourceRevision As String
    Friend Property VersionId As String
    Friend Property RightVersionId As String
    Friend Property Confirm As Boolean
    Friend Property Offset As Integer
    Friend Property Limit As Integer = 50
End Class

Friend NotInheritable Class VdmMcpArtifactComparison
    ''' <summary>
    ''' Kind "job", in any letter case, selects scheduler parsing; every other kind uses the section
    ''' parser.
    ''' </summary>
    Friend Shared Function Compare(kind As String, left As Byte(), right As Byte()) As Object
        Dim changes As New List(Of Object)()
        If kind = "job" Then
            Dim before As VdmMcpSchedulerDocument = VdmMcpSchedulerDocument.ReadSnapshot(left, "before.vdmj")
            Dim after As VdmMcpSchedulerDocument = VdmMcpSchedulerDocument.ReadSnapshot(right, "after.vdmj")
            Dim catalog As New VdmMcpSchedulerCatalog()
            CompareJobRecords("job", "job", before.Records, after.Records, catalog, changes)
            ' Views are paired by stored ordinal, so inserting a view at the front of a three-view
            ' job reports every position rather than one insertion.
            For index = 0 To Math.Max(before.Views.Count, after.Views.Count) - 1
                Dim beforeView As VdmMcpSchedulerView = If(index < before.Views.Count, before.Views(index), Nothing)
                Dim afterView As VdmMcpSchedulerView = If(index < after.Views.Count, after.Views(index), Nothing)
                Dim location As String = "views[" & CStr(index + 1) & "]"
                ' When only one side has a view at this index, the whole view is reported and its
                ' executions are skipped.
                If beforeView Is Nothing OrElse afterView Is Nothing Then
                    changes.Add(New With {.path = location, .change = If(beforeView Is Nothing, "added", "removed")})
                    Continue For
                End If
                ' View records are compared only as an exact-case ordered whole, and no values are
                ' emitted.
                If Not beforeView.Records.SequenceEqual(afterView.Records, StringComparer.Ordinal) Then
                    changes.Add(New With {.path = location,
                            .change = "native_view_reference_or_settings_changed",
                            .values_included = False})
                End If
                For execIndex = 0 To Math.Max(beforeView.Executions.Count, afterView.Executions.Count) - 1
                    Dim execLocation As String = location & ".executions[" & CStr(execIndex + 1) & "]"
                    ' Extra executions are reported by index: 2 before and 3 after gives
                    ' executions[3] "added".
                    If execIndex >= beforeView.Executions.Count OrElse execIndex >= afterView.Executions.Count Then
                        changes.Add(New With {.path = execLocation, .change = If(execIndex >= beforeView.Executions.Count, "added", "removed")})
                    Else
                        CompareJobRecords(execLocation, "execution", beforeView.Executions(execIndex).Records, afterView.Executions(execIndex).Records, catalog, changes)
                    End If
                Next
            Next
        Else
            ' The section name is each line's second "!!" field.
            Dim beforeSections As Dictionary(Of String, List(Of String)) = Sections(left)
            Dim afterSections As Dictionary(Of String, List(Of String)) = Sections(right)
            Dim opaqueSectionCount As Integer = 0
            Dim knownOpaque As HashSet(Of String) = New HashSet(Of String)(
                "Version,McpQueryView,McpConnection,McpQueries,McpParameters,MultiQuerySplitter,MultiQueryNameSplitter,TableCount,UseAdvancedQuery,AdvancedDetails,Parameter,ReportField,ReportTable,ReportJoin,Settings,StartFinishedReport,StartVisualize,StartChart,StartNotes,StartDetailGrid,StartSummaryGrid,StartPivotGrid,StartVoVView,VoVJob,VoVConnection".Split(","c),
                StringComparer.Ordinal)
            For Each name In beforeSections.Keys.Union(afterSections.Keys).OrderBy(Function(k) k, StringComparer.Ordinal)
                Dim beforeLines As List(Of String) = Nothing
                Dim afterLines As List(Of String) = Nothing
                beforeSections.TryGetValue(name, beforeLines)
                afterSections.TryGetValue(name, afterLines)
                ' A section present on only one side also counts as a difference.
                If beforeLines Is Nothing OrElse afterLines Is Nothing OrElse Not beforeLines.SequenceEqual(afterLines, StringComparer.Ordinal) Then
                    ' Names outside the listed set are not itemized; each adds one to a single
                    ' aggregate count, so their names stay out of the output.
                    If Not knownOpaque.Contains(name) Then
                        opaqueSectionCount += 1
                        Continue For
                    End If
                    changes.Add(New With {.path = "view." & name,
                            .change = If(beforeLines Is Nothing, "added", If(afterLines Is Nothing, "removed", "changed")),
                            .before_record_count = If(beforeLines Is Nothing, 0, beforeLines.Count),
                            .after_record_count = If(afterLines Is Nothing, 0, afterLines.Count),
                            .values_included = False})
                End If
            Next
            If opaqueSectionCount > 0 Then
                changes.Add(New With {.path = "view.opaque_native_sections",
                        .change = "changed",
                        .section_count = opaqueSectionCount,
                        .values_included = False})
            End If
        End If
        ' At most 1000 items are returned while total keeps the full count;
        ' record_order_or_encoding_only is true only when no change was found but the raw bytes
        ' still differ.
        Return New With {.items = changes.Take(1000).ToArray(), .total = changes.Count, .truncated = changes.Count > 1000, .record_order_or_encoding_only = changes.Count = 0 AndAlso Not left.SequenceEqual(right), .matching = "Native record keys; job views/executions matched by stored ordinal. Reordering may appear as multiple changes."}
    End Function

    ''' <summary>
    ''' Adds value changes for catalog fields of the given scope, then coarse flags for unclaimed
    ''' records and for any ordered record difference.
    ''' </summary>
    Private Shared Sub CompareJobRecords(location As String, scope As String, before As List(Of String), after As List(Of String), catalog As VdmMcpSchedulerCatalog, changes As List(Of Object))
        Dim recognized As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
        For Each field In catalog.Fields.Values.Where(Function(f) f.Scope = scope)
            recognized.Add(field.Record)
            ' A secret field is marked recognized before the skip, so its changes are hidden from
            ' the unclaimed-record check, though they still raise the native_records flag below.
            If field.IsSecret Then Continue For
            Dim beforeValue = field.Read(before), afterValue = field.Read(after)
            ' Values are compared by their JSON text, which under Option Compare Text ignores
            ' letter case.
            If JsonSerializer.Serialize(beforeValue) = JsonSerializer.Serialize(afterValue) Then Continue For
            changes.Add(New With {.path = location & "." & field.Path,
                    .change = "changed",
                    .before = SafeChoice(field.ValueType, Convert.ToString(beforeValue, CultureInfo.InvariantCulture)),
                    .after = SafeChoice(field.ValueType, Convert.ToString(afterValue, CultureInfo.InvariantCulture)),
                    .value_coverage = "Only installed native enum choices, Boolean and integer settings; free text is withheld."})
        Next
        ' A line's record key is its second "!!" field; lines whose key no field in this scope
        ' claims are compared as an ordered list.
        Dim beforeUnknown = before.Where(Function(line) Not recognized.Contains(line.Split({"!!"}, StringSplitOptions.None)(1))).ToArray()
        Dim afterUnknown = after.Where(Function(line) Not recognized.Contains(line.Split({"!!"}, StringSplitOptions.None)(1))).ToArray()
        If Not beforeUnknown.SequenceEqual(afterUnknown, StringComparer.Ordinal) Then
            changes.Add(New With {.path = location & ".parameters_or_opaque_native_records",
                    .change = "changed",
                    .values_included = False})
        End If
        ' This check covers every record, so any change found above also adds a native_records
        ' entry.
        If Not before.SequenceEqual(after, StringComparer.Ordinal) Then
            changes.Add(New With {.path = location & ".native_records",
                    .change = "changed",
                    .values_included = False})
        End If
    End Sub

    ''' <summary>
    ''' Returns a parsed Boolean, an integer or a defined enum name, and Nothing for anything else,
    ''' so free text is withheld.
    ''' </summary>
    Private Shared Function SafeChoice(type As Type, value As String) As Object
        If type Is GetType(Boolean) Then
            Dim parsed As Boolean
            If Boolean.TryParse(value, parsed) Then Return parsed
        ElseIf type Is GetType(Integer) Then
            Dim parsed As Integer
            If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then Return parsed
        ElseIf type IsNot Nothing AndAlso type.IsEnum Then
            Try
                ' Enum parsing is case-sensitive and accepts numeric strings; IsDefined then drops
                ' numbers with no named member, so "7" on an enum without 7 yields Nothing.
                Dim enumValue = [Enum].Parse(type, value, False)
                If [Enum].IsDefined(type, enumValue) Then Return enumValue.ToString()
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Groups a view file's lines by section name. Repeated names append in file order, and lines
    ''' with fewer than three "!!" fields go to "opaque".
    ''' </summary>
    Private Shared Function Sections(bytes As Byte()) As Dictionary(Of String, List(Of String))
        Dim result As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        Using reader As New StreamReader(New MemoryStream(bytes), Encoding.UTF8, True)
            Dim name As String = Nothing
            Dim ender As String = Nothing
            While Not reader.EndOfStream
                Dim line = reader.ReadLine()
                ' Inside a Start block, every line belongs to the block's section whatever its own
                ' fields say, including the closing line.
                If name IsNot Nothing Then
                    result(name).Add(line)
                    If line = ender Then name = Nothing
                Else
                    Dim parts = line.Split({"!!"}, StringSplitOptions.None)
                    Dim sectionName = If(parts.Length >= 3, parts(1), "opaque")
                    If Not result.ContainsKey(sectionName) Then result.Add(sectionName, New List(Of String)())
                    result(sectionName).Add(line)
                    ' Splitting "!!StartNotes!!" gives "", "StartNotes" and "", so a block opens
                    ' and ends at "!!EndNotes!!"; Substring(5) drops "Start".
                    If parts.Length >= 3 AndAlso sectionName.StartsWith("Start", StringComparison.Ordinal) AndAlso parts(2) = "" Then
                        name = sectionName
                        ender = "!!End" & sectionName.Substring(5) & "!!"
                    End If
                End If
            End While
        End Using
        Return result
    End Function
End Class
