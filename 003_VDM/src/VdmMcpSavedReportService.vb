' Renders a saved report layout against an already retrieved DataSet into a PDF and PNG page
' images. Each successful render is kept in memory as an inspection under a random id, and later
' page and byte-chunk reads are answered from that cache without new source data. Preflight is a
' static check on parameter names and script authorization. InspectAsync and ReadAsync run one at
' a time through the gate semaphore, while the inspection dictionary and the active flag are
' guarded by syncRoot. Once Clear runs, every later call fails, and the cache is capped at 10
' inspections and 128 MiB of artifact bytes. Under Option Compare Text, string = and <> ignore
' case, which affects the "pdf", operation and revision comparisons below.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports ModelContextProtocol
Imports ModelContextProtocol.Protocol

Friend NotInheritable Class VdmMcpSavedReportService

    ''' <summary>
    ''' Serializes InspectAsync and ReadAsync across their awaits, so a page render in ReadAsync
    ''' never mutates an inspection's Artifacts while another call is running.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Guards states and active. SyncLock cannot span an Await, so it is held only for short
    ''' checks.
    ''' </summary>
    Private ReadOnly syncRoot As New Object()
    Private ReadOnly states As New Dictionary(Of String, Inspection)(StringComparer.Ordinal)
    ''' <summary>
    ''' Once Clear sets this to False, nothing in this class sets it back, so the instance stays
    ''' unusable.
    ''' </summary>
    Private active As Boolean = True
    ''' <summary>
    ''' 128 × 1024 × 1024 bytes, counted over every stored artifact of every inspection.
    ''' </summary>
    Private Const MaximumCacheBytes As Long = 134217728L

    ''' <summary>
    ''' Clearing active first makes any in-flight call fail at its next RequireActive, including the
    ''' re-check InspectAsync makes under this lock before inserting.
    ''' </summary>
    Friend Sub Clear()
        SyncLock syncRoot
            active = False
            states.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called before and after each awaited render, so a session cleared mid-render returns no
    ''' result.
    ''' </summary>
    Private Sub RequireActive()
        SyncLock syncRoot
            If Not active Then
                Throw New McpException("The saved-report inspection session ended. Reopen the view in the current MCP session.")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks capacity early but is not under the gate. InspectAsync repeats the count check under
    ''' the lock before it inserts.
    ''' </summary>
    Friend Sub RequireCapacity()
        RequireActive()
        SyncLock syncRoot
            If states.Count >= 10 Then
                Throw New McpException("This MCP session has 10 saved-report inspections. Restart sharing before another inspection; no source SQL was executed for this request.")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when rendering may proceed, or a non-success payload when the layout has
    ''' scripts and allowScripts is False. Unknown report parameter names throw before the script
    ''' check is reached.
    ''' </summary>
    Friend Shared Function Preflight(source As VdmMcpNativeViewDocument, allowScripts As Boolean, Optional reportValues As Dictionary(Of String, JsonElement) = Nothing) As Object
        source.VerifySource()
        VdmMcpSavedReportLayout.Mode(source)
        Dim layout As Byte() = VdmMcpSavedReportLayout.Layout(source)
        If reportValues IsNot Nothing Then
            If reportValues.Count > 100 Then
                Throw New McpException("Supply at most 100 report_parameter_values.")
            End If
            ' Parameter names are the Name attributes of the children of the root's Parameters
            ' element. A child without that attribute gives a Nothing name, which matches no
            ' supplied key.
            Dim parametersElement As XElement = VdmMcpSavedReportLayout.ReadXml(Encoding.UTF8.GetString(layout), 2097152).Root.Element("Parameters")
            Dim names As String()
            If parametersElement Is Nothing Then
                names = Nothing
            Else
                names = parametersElement.Elements().Select(Function(element) CStr(element.Attribute("Name"))).ToArray()
            End If
            ' With no Parameters element, every supplied key is rejected, while an empty
            ' reportValues still passes.
            If names Is Nothing Then
                names = Array.Empty(Of String)()
            End If
            ' Matching is ordinal and case-sensitive despite Option Compare Text, so "region" is
            ' rejected when the layout declares "Region".
            If reportValues.Keys.Any(Function(name) Not names.Contains(name, StringComparer.Ordinal)) Then
                Throw New McpException("A report_parameter_values name does not match a parameter in the saved layout. Query parameters belong in parameter_values; no SQL was executed.")
            End If
        End If
        ' layout_revision carries the hash of the exact layout bytes that contain the scripts.
        If VdmMcpSavedReportLayout.HasScripts(layout) AndAlso Not allowScripts Then
            Return New With {
                .success = False,
                .needs_script_authorization = True,
                .sql_executed = False,
                .source_revision = source.Revision,
                .layout_revision = Hash(layout),
                .view_changed = False,
                .displayed_in_vdm = False,
                .automatic_retry_allowed = False,
                .next_action = "This saved report contains native scripts. Explicitly set allow_scripts=true only when authorized to execute that saved code locally. Native scripts have VDM permissions and can have external effects; worker isolation is cancellation protection, not a security sandbox."
            }
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Throws only when the total strictly exceeds the cap, so reaching exactly 128 MiB is allowed.
    ''' With 120 MiB stored, an extra 9 MiB gives 129 MiB and is rejected. Nothing is reserved, so
    ''' callers add their bytes after this returns.
    ''' </summary>
    Private Sub CheckSize(additional As Long)
        SyncLock syncRoot
            If additional + states.Values.Sum(Function(state) state.Artifacts.Values.Sum(Function(bytes) CLng(bytes.Length))) > MaximumCacheBytes Then
                Throw New McpException("The MCP inspection artifact cache exceeds 128 MiB. Existing inspections were retained; restart sharing to clear them and do not automatically replay source SQL.")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Available pages are parsed from "page-N" keys by dropping the first five characters and are
    ''' sorted ascending. With PdfPageCount 12 and images for pages 1–3, available is [1,2,3] and
    ''' all_pdf_pages_available_as_images is False.
    ''' </summary>
    Private Shared Function Output(state As Inspection, pages As Integer(), sqlExecuted As Boolean) As Object
        Dim available As Integer() = state.Artifacts.Keys _
            .Where(Function(name) name.StartsWith("page-", StringComparison.Ordinal)) _
            .Select(Function(name) Integer.Parse(name.Substring(5), CultureInfo.InvariantCulture)) _
            .Order() _
            .ToArray()
        Dim coverage = New With {
            .pdf_page_count = state.Result.PdfPageCount,
            .native_report_page_count = state.Result.NativePageCount,
            .returned_image_pages = pages,
            .available_image_pages = available,
            .all_pdf_pages_available_as_images = available.Length = state.Result.PdfPageCount,
            .saved_pdf_page_range = state.Result.SavedPdfPageRange,
            .all_native_pages_exported = String.IsNullOrWhiteSpace(state.Result.SavedPdfPageRange) AndAlso state.Result.NativePageCount = state.Result.PdfPageCount,
            .image_maximum_edge_pixels = 1600,
            .notice = "Images show the listed PDF pages only, at bounded resolution; availability is not proof of model review. The actual PDF retains its full exported pages and saved PDF options. Data coverage is bounded, not proof of future/full database output."
        }
        ' Images is filled in the same order as the pages argument, not the sorted available
        ' order.
        Dim result As New VdmMcpFinishedReportOutput()
        result.Payload = New With {
            .success = True,
            .inspection_id = state.Id,
            .expected_revision = state.Revision,
            .source_revision = state.Source.Revision,
            .layout_revision = state.LayoutRevision,
            .data_revision = state.DataRevision,
            .report_mode = VdmMcpSavedReportLayout.Mode(state.Source),
            .source_execution = state.Execution,
            .preview_tables = state.Tables,
            .report_parameters = state.Result.ReportParameters,
            .results_truncated = state.Execution.GetProperty("results_truncated").GetBoolean(),
            .page_coverage = coverage,
            .layout_geometry = VdmMcpLayoutGeometry.Compact(state.Result.LayoutGeometry),
            .native_analyzer = state.Result.Analyzer,
            .rendered_text = state.Result.RenderedText,
            .rendered_text_characters = state.Result.RenderedTextCharacters,
            .rendered_text_truncated = state.Result.RenderedTextCharacters > 16000,
            .text_extraction = New With {
                .available = state.Result.TextAvailable,
                .exception_type = state.Result.TextFailureType,
                .coverage = "Text is extracted from the actual exported PDF, capped at 16000 characters. Unavailable text is not evidence of a blank page."
            },
            .artifacts = state.Artifacts _
                .OrderBy(Function(item) item.Key, StringComparer.Ordinal) _
                .Select(Function(item) New With {
                    .artifact_id = item.Key,
                    .mime_type = If(item.Key = "pdf", "application/pdf", "image/png"),
                    .size_bytes = item.Value.Length,
                    .sha256 = Hash(item.Value)
                }),
            .sql_executed = sqlExecuted,
            .view_changed = False,
            .displayed_in_vdm = False,
            .uses_vdm_model_api = False,
            .next_action = "Inspect returned pages; request further PDF pages without rerunning SQL. Use get_saved_finished_report_artifact for bounded base64 chunks of the actual PDF/PNG bytes. This inspection cannot save, apply or repair a view."
        }
        ' The dictionary indexer throws for a page without an image. ReadAsync renders missing
        ' pages before it calls this.
        result.Images = pages.Select(Function(page) state.Artifacts("page-" & page.ToString(CultureInfo.InvariantCulture))).ToList()
        Return result
    End Function

    ''' <summary>
    ''' Returns one base64 chunk. An offset equal to the length is accepted and yields zero bytes
    ''' with no next offset. For a 600000-byte PDF with max 262144, offset 0 returns 262144 bytes
    ''' with next 262144, and offset 524288 returns 75712 bytes with next Nothing.
    ''' </summary>
    Private Shared Function Artifact(state As Inspection, request As VdmMcpFinishedReportRequest) As Object
        Dim bytes As Byte() = Nothing
        ' The artifact id lookup is ordinal, so ids must be passed exactly as listed.
        If request.ArtifactId Is Nothing OrElse Not state.Artifacts.TryGetValue(request.ArtifactId, bytes) Then
            Throw New McpException("Use an artifact_id returned by this inspection or its page request.")
        End If
        If request.OffsetBytes < 0 OrElse request.OffsetBytes > bytes.Length OrElse request.MaxBytes < 1 OrElse request.MaxBytes > 262144 Then
            Throw New McpException("offset_bytes must be within this artifact and max_bytes must be between 1 and 262144.")
        End If
        Dim count As Integer = Math.Min(request.MaxBytes, bytes.Length - request.OffsetBytes)
        Dim nextOffset As Integer?
        If request.OffsetBytes + count >= bytes.Length Then
            nextOffset = Nothing
        Else
            nextOffset = request.OffsetBytes + count
        End If
        ' sha256 hashes the whole artifact, not the chunk, so reassembled chunks can be checked
        ' against it.
        Return New With {
            .inspection_id = state.Id,
            .expected_revision = state.Revision,
            .artifact_id = request.ArtifactId,
            .mime_type = If(request.ArtifactId = "pdf", "application/pdf", "image/png"),
            .encoding = "base64",
            .content = Convert.ToBase64String(bytes, request.OffsetBytes, count),
            .sha256 = Hash(bytes),
            .total_bytes = bytes.Length,
            .offset_bytes = request.OffsetBytes,
            .returned_bytes = count,
            .next_offset = nextOffset,
            .sql_executed = False,
            .view_changed = False,
            .displayed_in_vdm = False
        }
    End Function

    ''' <summary>
    ''' Wraps the failure JSON as an error tool result carrying the same JSON as structured content
    ''' and as text. sql_executed is read back from the serialized execution, so every execution
    ''' passed here needs a boolean sql_executed property.
    ''' </summary>
    Private Shared Function Failure(result As VdmMcpSavedReportRenderResult, execution As Object) As Object
        Dim payload As JsonElement = JsonSerializer.SerializeToElement(New With {
            .success = False,
            .[error] = New With {
                .category = "saved_report_inspection_failed",
                .code = result.FailureCode,
                .phase = result.Phase,
                .exception_type = result.FailureType
            },
            .needs_script_authorization = result.ScriptAuthorizationRequired,
            .missing_report_parameters = result.MissingReportParameters,
            .report_parameters = result.ReportParameters,
            .source_execution = execution,
            .sql_executed = JsonSerializer.SerializeToElement(Of Object)(execution).GetProperty("sql_executed").GetBoolean(),
            .layout_geometry = VdmMcpLayoutGeometry.Compact(result.LayoutGeometry),
            .native_analyzer = result.Analyzer,
            .view_changed = False,
            .displayed_in_vdm = False,
            .automatic_retry_allowed = False,
            .next_action = "The source view was not rewritten or repaired. Inspect the failure phase and required report inputs; do not automatically retry source SQL or treat an unavailable check as a layout defect."
        })
        Dim toolResult As New CallToolResult() With {
            .IsError = True,
            .StructuredContent = payload,
            .Content = New ContentBlock() {New TextContentBlock() With {.Text = payload.GetRawText()}}
        }
        Return New VdmMcpErrorOutput(toolResult)
    End Function

    ''' <summary>
    ''' Hex digest used for layout, data and artifact revisions.
    ''' </summary>
    Private Shared Function Hash(bytes As Byte()) As String
        Return Net48.ToHexString(Net48.HashData(bytes))
    End Function

    ''' <summary>
    ''' One cached render. Id and Revision never change after creation, and Artifacts holds "pdf"
    ''' plus "page-N" images and grows as ReadAsync renders more pages.
    ''' </summary>
    Private NotInheritable Class Inspection
        Friend Id As String
        Friend Revision As String
        Friend ConnectionId As String
        Friend Source As VdmMcpNativeViewDocument
        Friend LayoutRevision As String
        Friend DataRevision As String
        ''' <summary>
        ''' Captured at inspection time and run again on every later read, alongside the caller's
        ''' own verify.
        ''' </summary>
        Friend Verify As Action
        Friend Execution As JsonElement
        Friend Result As VdmMcpSavedReportRenderResult
        Friend Tables As Object
        Friend Artifacts As New Dictionary(Of String, Byte())(StringComparer.Ordinal)
    End Class

    Friend Async Function InspectAsync(source As VdmMcpNativeViewDocument, data As DataSet, execution As Object, values As Dictionary(Of String, VdmMcpBoundValue), request As VdmMcpFinishedReportRequest, verify As Action, token As CancellationToken) As Task(Of Object)
        ' If the wait is cancelled, no Release runs, because the Try starts only after the gate is
        ' acquired.
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            RequireActive()
            verify()
            Dim layout As Byte() = VdmMcpSavedReportLayout.Layout(source)
            ' View parameter names gain the "ViewParameter_" prefix, so "From" becomes
            ' "ViewParameter_From". DBNull is serialized as JSON null.
            Dim viewValues As New Dictionary(Of String, JsonElement)(StringComparer.Ordinal)
            For Each item As KeyValuePair(Of String, VdmMcpBoundValue) In values
                viewValues("ViewParameter_" & item.Key) = JsonSerializer.SerializeToElement(Of Object)(If(item.Value.Value Is DBNull.Value, Nothing, item.Value.Value))
            Next
            Dim result As VdmMcpSavedReportRenderResult = Await VdmMcpSavedReportRender.ExecuteAsync(New VdmMcpSavedReportRenderRequest() With {
                .Layout = layout,
                .Mode = VdmMcpSavedReportLayout.Mode(source),
                .AllowScripts = request.AllowScripts,
                .ViewParameterValues = viewValues,
                .ReportParameterValues = request.ReportParameterValues
            }, data, Nothing, token).ConfigureAwait(False)
            ' The render may take long, so cancellation, session state and source verification are
            ' checked again before anything is stored.
            token.ThrowIfCancellationRequested()
            RequireActive()
            verify()
            ' A failed render is returned without creating or storing an inspection.
            If Not result.Success Then
                Return Failure(result, execution)
            End If
            ' Id and Revision are independent GUIDs in "N" form, 32 hex digits each.
            Dim state As New Inspection() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Revision = Guid.NewGuid().ToString("N"),
                .ConnectionId = request.ConnectionId,
                .Source = source,
                .LayoutRevision = Hash(layout),
                .Verify = verify,
                .Execution = JsonSerializer.SerializeToElement(Of Object)(execution),
                .Result = result
            }
            ' DataRevision hashes the DataSet XML with its schema followed by the JSON of the view
            ' and report values. The same rows rendered with different parameters therefore get
            ' different revisions.
            Using stream As New MemoryStream()
                data.WriteXml(stream, XmlWriteMode.WriteSchema)
                Dim parameterBytes As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(New With {
                    .view = viewValues,
                    .report = request.ReportParameterValues
                }))
                stream.Write(parameterBytes, 0, parameterBytes.Length)
                state.DataRevision = Hash(stream.ToArray())
            End Using
            state.Tables = data.Tables.Cast(Of DataTable)().Select(Function(table) New With {
                .table_name = table.TableName,
                .row_count = table.Rows.Count
            }).ToArray()
            state.Artifacts("pdf") = result.Pdf
            For Each image As KeyValuePair(Of Integer, Byte()) In result.Images
                state.Artifacts("page-" & image.Key.ToString(CultureInfo.InvariantCulture)) = image.Value
            Next
            ' A cache-limit exception becomes an ordinary failure payload by overwriting the phase
            ' and code on the render result.
            Try
                CheckSize(state.Artifacts.Values.Sum(Function(bytes) CLng(bytes.Length)))
            Catch ex As McpException
                result.Phase = "artifact_cache_limit"
                result.FailureCode = "artifact_cache_limit"
                Return Failure(result, execution)
            End Try
            ' The count is re-checked under the lock together with active, so a Clear or a full
            ' cache since RequireCapacity still stops the insert.
            SyncLock syncRoot
                RequireActive()
                If states.Count >= 10 Then
                    result.Phase = "inspection_receipt_limit"
                    result.FailureCode = "inspection_receipt_limit"
                    Return Failure(result, execution)
                End If
                states.Add(state.Id, state)
            End SyncLock
            Return Output(state, result.Pages, state.Execution.GetProperty("sql_executed").GetBoolean())
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' The "inspection_artifact" operation returns a byte chunk, and any other operation returns
    ''' page images. The connection id match ignores case, and the revision check ignores case under
    ''' Option Compare Text.
    ''' </summary>
    Friend Async Function ReadAsync(operation As String, request As VdmMcpFinishedReportRequest, verify As Action, token As CancellationToken) As Task(Of Object)
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            RequireActive()
            verify()
            Dim state As Inspection = Nothing
            SyncLock syncRoot
                If request.InspectionId Is Nothing OrElse Not states.TryGetValue(request.InspectionId, state) OrElse Not String.Equals(state.ConnectionId, request.ConnectionId, StringComparison.OrdinalIgnoreCase) Then
                    Throw New McpException("Saved-report inspection is unavailable. Use inspect_saved_finished_report first.")
                End If
            End SyncLock
            ' The stored verify runs outside the lock because it is caller-supplied code.
            state.Verify()
            If request.ExpectedRevision <> state.Revision Then
                Throw New McpException("Use the current expected_revision from this immutable saved-report inspection.")
            End If
            If operation = "inspection_artifact" Then
                Return Artifact(state, request)
            End If
            ' Pages default to those returned by the original inspection and are de-duplicated, so
            ' [3,3,5] becomes [3,5]. An explicit empty array fails the 1–10 check.
            Dim requested As Integer() = If(request.Pages, state.Result.Pages).Distinct().ToArray()
            If requested.Length < 1 OrElse requested.Length > 10 OrElse requested.Any(Function(page) page < 1 OrElse page > state.Result.PdfPageCount) Then
                Throw New McpException("Request 1–10 distinct PDF page numbers within the returned pdf_page_count, starting at 1.")
            End If
            ' Missing pages are rendered from the cached PDF bytes with no DataSet, so no source
            ' data is read again.
            Dim missing As Integer() = requested.Where(Function(page) Not state.Artifacts.ContainsKey("page-" & page.ToString(CultureInfo.InvariantCulture))).ToArray()
            If missing.Length > 0 Then
                Dim result As VdmMcpSavedReportRenderResult = Await VdmMcpSavedReportRender.ExecuteAsync(New VdmMcpSavedReportRenderRequest() With {
                    .PagesOnly = True,
                    .Pages = missing
                }, Nothing, state.Artifacts("pdf"), token).ConfigureAwait(False)
                token.ThrowIfCancellationRequested()
                RequireActive()
                verify()
                state.Verify()
                If Not result.Success Then
                    ' A failed page render leaves the cached inspection unchanged and reports
                    ' sql_executed False.
                    Return Failure(result, New With {.sql_executed = False})
                End If
                ' Only the new images are counted, because this inspection's existing artifacts
                ' are already in states.
                CheckSize(result.Images.Values.Sum(Function(bytes) CLng(bytes.Length)))
                For Each image As KeyValuePair(Of Integer, Byte()) In result.Images
                    state.Artifacts("page-" & image.Key.ToString(CultureInfo.InvariantCulture)) = image.Value
                Next
            End If
            Return Output(state, requested, False)
        Finally
            gate.Release()
        End Try
    End Function

End Class
