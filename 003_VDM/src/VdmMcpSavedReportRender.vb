' Saved-report inspection runs in a separate worker process. ExecuteAsync fills a fresh temporary
' directory with request.json, data.xml and optionally report.pdf, starts the executable beside
' this assembly with CommandSwitch and that directory, and waits up to 40 seconds. Inside the
' worker, Run loads the saved layout, rebinds its sources to the DataSet, applies parameters,
' renders and exports the PDF, rasterizes chosen pages and writes result.json. The directory is
' the only state the two sides share; the host reads the results back under size caps and then
' deletes the directory.
Option Compare Text

Imports DevExpress.Pdf
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.Security
Imports DevExpress.XtraReports.UI
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class VdmMcpSavedReportRender
    Friend Const CommandSwitch As String = "--mcp-saved-report-inspection"
    ''' <summary>
    ''' Sixteen MiB, 16,777,216 bytes; the worker enforces it on the exported PDF and the host again
    ''' on every artifact it reads.
    ''' </summary>
    Friend Const MaximumArtifactBytes As Integer = 16 * 1024 * 1024

    ''' <summary>
    ''' Phase is updated before each step, so on failure result.json names the last step reached.
    ''' Exceptions become FailureType and FailureCode rather than escaping, and result.json is
    ''' written on every path that reaches the end of the method or the early parameter return.
    ''' </summary>
    Friend Shared Sub Run(directory As String)
        Dim result As New VdmMcpSavedReportRenderResult With {.Phase = "load_request"}
        Try
            Dim request = JsonSerializer.Deserialize(Of VdmMcpSavedReportRenderRequest)(File.ReadAllText(IO.Path.Combine(directory, "request.json")))
            ' In PagesOnly mode nothing is rendered; the host already wrote report.pdf, and only
            ' its pages are rasterized.
            If Not request.PagesOnly Then
                Dim data As New DataSet With {.EnforceConstraints = False}
                ' ReadSchema restores the column types that ExecuteAsync wrote with WriteSchema.
                ' With constraints off, rows that break keys or relations still load.
                data.ReadXml(IO.Path.Combine(directory, "data.xml"), XmlReadMode.ReadSchema)
                result.Phase = "load_saved_layout"
                Using report As New XtraReport()
                    ' Serialized query data is stripped from the layout, so the report can only
                    ' see the DataSet bound below.
                    Using layout As New MemoryStream(FinishedReportDesignerNativeBuilder.WithoutSerializedQueryData(request.Layout), False)
                        report.LoadLayoutFromXml(layout, False)
                    End Using
                    BindSavedSources(report, data)
                    ' Option Compare Text makes this and the later Mode comparison
                    ' case-insensitive. Multi clears the root source so that only detail bands
                    ' bind data; any other value names the root table.
                    If request.Mode = "Multi" Then
                        report.DataSource = Nothing
                    Else
                        report.DataMember = request.Mode
                    End If
                    ' Scripts count as present through either script source text or script
                    ' bindings. Without AllowScripts the run is refused and
                    ' ScriptAuthorizationRequired tells the caller that consent is needed.
                    If Not String.IsNullOrWhiteSpace(report.ScriptsSource) OrElse FinishedReportDesignerScripts.Bindings(report).Count > 0 Then
                        If Not request.AllowScripts Then
                            result.ScriptAuthorizationRequired = True
                            Throw Rejected("native_script_authorization_required")
                        End If
                    End If
                    ' This setting is global to the process, which here is a worker dedicated to
                    ' one inspection.
                    If request.AllowScripts Then ScriptPermissionManager.GlobalInstance = New ScriptPermissionManager(ExecutionMode.Unrestricted)
                    For Each detail In FinishedReportDesignerNativeBuilder.AllBands(report).OfType(Of DetailReportBand)()
                        If Not data.Tables.Contains(detail.DataMember) Then Throw Rejected("saved_section_data_unavailable")
                    Next
                    If request.Mode <> "Multi" AndAlso Not data.Tables.Contains(request.Mode) Then Throw Rejected("saved_root_data_unavailable")
                    BindParameters(report, request, result)
                    ' When required parameters lack values, nothing is rendered; the result is
                    ' written early below so the caller can ask for them.
                    If result.MissingReportParameters.Count > 0 Then
                        result.Phase = "report_parameter_input_required"
                    Else
                        ' The data fingerprint is taken before rendering and compared after
                        ' export, so a script that altered the bound data during CreateDocument
                        ' causes a rejection.
                        Dim boundDataFingerprint = FinishedReportDesignerBoundData.Capture(report, data, data).QueryDataFingerprint()
                        result.LayoutGeometry = JsonSerializer.SerializeToElement(FinishedReportDesignerContextService.DescribeLayoutGeometry(report))
                        ' The analyzer runs once before rendering, so its findings survive a
                        ' failure in create_document, and runs again after export.
                        result.Analyzer = Analyze(report)
                        result.Phase = "create_document"
                        ' This stops the report from prompting for parameters, since
                        ' BindParameters has already set them.
                        report.RequestParameters = False
                        FinishedReportDesignerChartRenderScope.ForReport(report)
                        report.CreateDocument(False)
                        result.NativePageCount = report.Pages.Count
                        result.SavedPdfPageRange = report.ExportOptions.Pdf.PageRange
                        result.Phase = "export_pdf"
                        report.ExportToPdf(IO.Path.Combine(directory, "report.pdf"))
                        ' The size is checked after the file is written, because the PDF's size is
                        ' only known once export finishes.
                        If New FileInfo(IO.Path.Combine(directory, "report.pdf")).Length > MaximumArtifactBytes Then Throw Rejected("artifact_size_limit")
                        If boundDataFingerprint <> FinishedReportDesignerBoundData.Capture(report, data, data).QueryDataFingerprint() Then Throw Rejected("script_modified_runtime_data")
                        result.Phase = "native_analyzer"
                        result.Analyzer = Analyze(report)
                    End If
                End Using
                data.Dispose()
                If result.MissingReportParameters.Count > 0 Then
                    File.WriteAllText(IO.Path.Combine(directory, "result.json"), JsonSerializer.Serialize(result))
                    Return
                End If
            End If
            result.Phase = "read_pdf_pages"
            Using viewer As New PdfViewer()
                ' A password prompt becomes a rejection instead of waiting for input.
                AddHandler viewer.PasswordRequested, Sub(sender, args) Throw Rejected("password_protected_pdf")
                viewer.LoadDocument(IO.Path.Combine(directory, "report.pdf"))
                result.PdfPageCount = viewer.PageCount
                If Not request.PagesOnly Then
                    Try
                        viewer.SelectAllText()
                        Dim content = If(viewer.GetSelectionContent().Text, "")
                        result.RenderedTextCharacters = content.Length
                        ' Text is capped at 16,000 characters, while RenderedTextCharacters keeps
                        ' the full length. A text extraction failure is recorded but does not fail
                        ' the run.
                        result.RenderedText = content.Substring(0, Math.Min(16000, content.Length))
                        result.TextAvailable = True
                    Catch ex As Exception
                        result.TextFailureType = ex.GetType().FullName
                    End Try
                End If
                ' By default the first, middle and last pages are used. With 7 pages that gives
                ' {1, 4, 7}; with 1 page, {1, 1, 1} reduces to {1}; with 0 pages it becomes {1,
                ' 0}, which the next check rejects.
                Dim pages = If(request.Pages, {1, Math.Max(1, (result.PdfPageCount + 1) \ 2), result.PdfPageCount}).Distinct().ToArray()
                ' Each page in the list must lie between 1 and the page count, and the list may
                ' hold at most ten pages after duplicates are removed.
                If pages.Length > 10 OrElse pages.Any(Function(page) page < 1 OrElse page > result.PdfPageCount) Then Throw Rejected("page_out_of_range")
                For Each page In pages
                    Using image = viewer.CreateBitmap(page, 1600)
                        image.Save(IO.Path.Combine(directory, "page-" & page.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".png"), ImageFormat.Png)
                    End Using
                Next
                result.Pages = pages
            End Using
            ' Any form still open after rendering means report code created UI, and the run is
            ' refused.
            If Application.OpenForms.Count <> 0 Then Throw Rejected("native_code_created_form")
            result.Success = True
            result.Phase = "complete"
        Catch ex As Exception
            result.FailureType = ex.GetType().FullName
            ' FailureCode is Nothing for exceptions not built by Rejected.
            result.FailureCode = TryCast(ex.Data("VDM.MCP.inspection_code"), String)
        End Try
        File.WriteAllText(IO.Path.Combine(directory, "result.json"), JsonSerializer.Serialize(result))
    End Sub

    ''' <summary>
    ''' Each source object exposing a writable DataSource is pointed at the DataSet. Its DataMember
    ''' is read first and written back afterward, so the original member survives the change.
    ''' Control bindings that name a member but have no source of their own are then rebuilt against
    ''' the DataSet.
    ''' </summary>
    Private Shared Sub BindSavedSources(report As XtraReport, data As DataSet)
        For Each source In FinishedReportDesignerBoundData.SourceObjects(report)
            Dim properties = TypeDescriptor.GetProperties(source.Value)
            Dim dataSource = properties.Find("DataSource", False), member = properties.Find("DataMember", False)
            If dataSource Is Nothing OrElse dataSource.IsReadOnly Then Continue For
            Dim originalMember = member?.GetValue(source.Value)
            dataSource.SetValue(source.Value, data)
            If member IsNot Nothing AndAlso Not member.IsReadOnly Then member.SetValue(source.Value, originalMember)
        Next
        For Each control In FinishedReportDesignerNativeBuilder.AllControls(report)
            ' ToArray takes a snapshot, so bindings can be removed and added while looping.
            For Each binding In control.DataBindings.Cast(Of XRBinding)().ToArray()
                If binding.DataSource Is Nothing AndAlso Not String.IsNullOrWhiteSpace(binding.DataMember) Then
                    control.DataBindings.Remove(binding)
                    control.DataBindings.Add(New XRBinding(binding.PropertyName, data, binding.DataMember, binding.FormatString))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The code travels in the exception's Data under the key that Run's catch block reads back.
    ''' </summary>
    Private Shared Function Rejected(code As String) As InvalidOperationException
        Dim ex As New InvalidOperationException()
        ex.Data("VDM.MCP.inspection_code") = code
        Return ex
    End Function

    ''' <summary>
    ''' Analyze never throws. Findings are capped at 250, and total_findings and findings_truncated
    ''' report how many were cut. A failing detector yields available = False with the exception
    ''' type.
    ''' </summary>
    Private Shared Function Analyze(report As XtraReport) As JsonElement
        Try
            Dim findings = New DevExpress.XtraReports.Diagnostics.ReportErrorDetector(report).Detect()
            Return JsonSerializer.SerializeToElement(New With {.available = True, .total_findings = findings.Count, .findings_truncated = findings.Count > 250, .findings = findings.Take(250).Select(Function(f) New With {.code = f.Code, .message = f.Message, .component = TryCast(f.Data, XRControl)?.Name, .source = f.ErrorSource.ToString(), .severity = f.ErrorType.ToString(), .category = f.ErrorCategory.ToString()}), .coverage = "Installed native ReportErrorDetector findings; no designer form was created. Unavailable checks are not defects and no repairs were applied."})
        Catch ex As Exception
            Return JsonSerializer.SerializeToElement(New With {.available = False, .exception_type = ex.GetType().FullName, .coverage = "The installed native analyzer could not complete; this is not a demonstrated layout defect and no repairs were applied."})
        End Try
    End Function

    Private Shared Sub BindParameters(report As XtraReport, request As VdmMcpSavedReportRenderRequest, result As VdmMcpSavedReportRenderResult)
        Dim values = If(request.ReportParameterValues, New Dictionary(Of String, JsonElement)(StringComparer.Ordinal))
        ' Parameters are described before any validation, so the result lists them even if a later
        ' check rejects the request.
        result.ReportParameters = report.Parameters.Cast(Of Parameter)().Select(Function(parameter) CObj(New With {.name = parameter.Name, .data_type = parameter.Type.Name, .multi_value = parameter.MultiValue, .allow_null = parameter.AllowNull, .visible = parameter.Visible, .override_supplied = values.ContainsKey(parameter.Name)})).ToList()
        ' Supplied override keys must match parameter names exactly, compared ordinally; more than
        ' 100 keys, or any unknown key, rejects the request.
        If values.Count > 100 Then Throw Rejected("report_parameter_limit")
        For Each key In values.Keys
            If Not report.Parameters.Cast(Of Parameter)().Any(Function(parameter) String.Equals(parameter.Name, key, StringComparison.Ordinal)) Then Throw Rejected("unknown_report_parameter")
        Next
        For Each parameter In report.Parameters
            Dim value As JsonElement
            If values.TryGetValue(parameter.Name, value) Then
                Dim type = parameter.Type
                ' Explicit overrides accept only these scalar types and single-value parameters.
                If Not {GetType(String), GetType(Boolean), GetType(Integer), GetType(Long), GetType(Decimal), GetType(Double), GetType(Date), GetType(Guid)}.Contains(type) OrElse parameter.MultiValue Then Throw Rejected("unsupported_report_parameter_type")
                parameter.Value = JsonSerializer.Deserialize(value, type)
            ElseIf request.ViewParameterValues IsNot Nothing AndAlso request.ViewParameterValues.TryGetValue(parameter.Name, value) Then
                ' View values are the fallback. Non-string types are deserialized, while string
                ' parameters take the raw JSON text, with JSON null turned into an empty string.
                parameter.Value = If(parameter.Type IsNot GetType(String), JsonSerializer.Deserialize(value, parameter.Type), If(value.ValueKind <> JsonValueKind.Null, value.ToString(), ""))
            End If
            ' A parameter still holding Nothing or DBNull counts as missing only when it does not
            ' allow null.
            If parameter.Value Is Nothing OrElse parameter.Value Is DBNull.Value Then
                If Not parameter.AllowNull Then result.MissingReportParameters.Add(New With {.name = parameter.Name, .data_type = parameter.Type.Name, .required = True})
            End If
        Next
    End Sub

    Friend Shared Async Function ExecuteAsync(request As VdmMcpSavedReportRenderRequest, data As DataSet, pdf() As Byte, token As Threading.CancellationToken) As Task(Of VdmMcpSavedReportRenderResult)
        ' The worker executable is this assembly's path with the extension changed to .exe.
        Dim executable = IO.Path.ChangeExtension(GetType(VdmMcpSavedReportRender).Assembly.Location, ".exe")
        If Not File.Exists(executable) Then Throw New InvalidOperationException("The native saved-report inspection executable is unavailable.")
        ' A Guid in N format gives each call its own directory, so concurrent inspections do not
        ' share files.
        Dim directory = IO.Path.Combine(Path.GetTempPath(), "VDM-MCP-Report-Inspection-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(directory)
        Try
            Await Net48.WriteAllTextAsync(IO.Path.Combine(directory, "request.json"), JsonSerializer.Serialize(request), token).ConfigureAwait(False)
            If data IsNot Nothing Then data.WriteXml(IO.Path.Combine(directory, "data.xml"), XmlWriteMode.WriteSchema)
            If pdf IsNot Nothing Then Await Net48.WriteAllBytesAsync(IO.Path.Combine(directory, "report.pdf"), pdf, token).ConfigureAwait(False)
            Dim startInfo As New ProcessStartInfo(executable) With {.UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = Path.GetDirectoryName(executable)}
            startInfo.Arguments = CommandSwitch & " """ & directory & """"
            Using process As New Process() With {.StartInfo = startInfo}
                process.Start()
                Using deadline = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
                    ' The 40-second deadline is linked to the caller's token. If either fires, the
                    ' worker is killed and awaited until it really exits. Caller cancellation then
                    ' throws; a deadline alone returns a timeout result.
                    deadline.CancelAfter(TimeSpan.FromSeconds(40))
                    Dim timedOut = False
                    Try
                        Await process.WaitForExitAsync(deadline.Token).ConfigureAwait(False)
                    Catch ex As OperationCanceledException
                        If Not process.HasExited Then process.Kill()
                        timedOut = True
                    End Try
                    If timedOut Then
                        Await process.WaitForExitAsync(Nothing).ConfigureAwait(False)
                        token.ThrowIfCancellationRequested()
                        Return New VdmMcpSavedReportRenderResult With {.FailureType = GetType(TimeoutException).FullName, .Phase = "inspection_deadline"}
                    End If
                End Using
                Dim resultPath = IO.Path.Combine(directory, "result.json")
                ' A non-zero exit code, a missing result file or one over 4 MiB all produce one
                ' generic worker failure, without parsing the file.
                If process.ExitCode <> 0 OrElse Not File.Exists(resultPath) OrElse New FileInfo(resultPath).Length > 4 * 1024 * 1024 Then Return New VdmMcpSavedReportRenderResult With {.Phase = "worker_exit", .FailureType = "NativeInspectionWorkerFailure"}
                Dim result = JsonSerializer.Deserialize(Of VdmMcpSavedReportRenderResult)(Await Net48.ReadAllTextAsync(resultPath, token).ConfigureAwait(False))
                ' Results that did not succeed are returned without reading any artifacts.
                If Not result.Success Then Return result
                If Not request.PagesOnly Then
                    ' In PagesOnly mode the PDF came from the caller, so it is not read back.
                    result.Pdf = Await ReadArtifactAsync(IO.Path.Combine(directory, "report.pdf"), token).ConfigureAwait(False)
                End If
                For Each page In result.Pages
                    result.Images(page) = Await ReadArtifactAsync(IO.Path.Combine(directory, "page-" & page.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".png"), token).ConfigureAwait(False)
                Next
                Return result
            End Using
        Finally
            ' Cleanup errors are swallowed so they do not replace the returned result or the
            ' exception already in flight.
            Try
                IO.Directory.Delete(directory, True)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Function

    Private Shared Async Function ReadArtifactAsync(path As String, token As Threading.CancellationToken) As Task(Of Byte())
        ' The length is checked before reading, and the byte count is checked again afterward, so
        ' no artifact over the cap is returned.
        If Not File.Exists(path) OrElse New FileInfo(path).Length > MaximumArtifactBytes Then Throw New InvalidOperationException("An inspection artifact is missing or exceeds 16 MiB.")
        Dim bytes = Await Net48.ReadAllBytesAsync(path, token).ConfigureAwait(False)
        If bytes.Length > MaximumArtifactBytes Then Throw New InvalidOperationException("An inspection artifact exceeds 16 MiB.")
        Return bytes
    End Function
End Class
