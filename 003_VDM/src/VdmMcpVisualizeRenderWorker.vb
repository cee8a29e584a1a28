' Runs native dashboard rendering in a child process and returns its evidence. In the calling
' process, RenderAsync writes the dashboard XML and the data set, with schema, into a fresh temp
' directory. It then starts this same executable with CommandSwitch and that directory, waits up
' to 40 seconds, and reads result.json back. In the child, Run loads both files, saves the
' normalized layout, applies any stored initial state, and captures a PNG plus per-item native
' data for the initial view and for each tab page. The directory is the only channel between the
' two sides, and Run writes result.json on success or failure unless the process dies first.
Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.ViewerData
Imports DevExpress.DashboardWin

Friend NotInheritable Class VdmMcpVisualizeRenderWorker
    Inherits System.Object

    ''' <summary>
    ''' Must match the check in Program.Main, which sends a two-argument launch starting with this
    ''' switch to Run.
    ''' </summary>
    Friend Const CommandSwitch As String = "--mcp-visualize-render"

    Friend Shared Async Function RenderAsync(
        ByVal xml As String,
        ByVal data As DataSet,
        ByVal token As CancellationToken) As Task(Of VdmMcpVisualizeRenderResult)

        ' The child is this assembly's own path with an .exe extension, so it runs the same
        ' program. If that file is missing, the method throws instead of returning an error
        ' result.
        Dim executable As String = Path.ChangeExtension(GetType(VdmMcpVisualizeRenderWorker).Assembly.Location, ".exe")

        If Not File.Exists(executable) Then
            Throw New InvalidOperationException("The native dashboard render executable is unavailable.")
        End If

        ' A new GUID per call keeps concurrent renders apart, and the outer Finally deletes the
        ' directory.
        Dim workDirectory As String = Path.Combine(Path.GetTempPath(), "VDM-MCP-Visualize-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(workDirectory)

        Try
            Await Net48.WriteAllTextAsync(Path.Combine(workDirectory, "dashboard.xml"), xml, token).ConfigureAwait(False)
            ' WriteSchema lets Run rebuild the tables with their column types through ReadSchema.
            data.WriteXml(Path.Combine(workDirectory, "data.xml"), XmlWriteMode.WriteSchema)

            Dim info As New ProcessStartInfo(executable) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WorkingDirectory = Path.GetDirectoryName(executable)
            }

            ' The path is quoted, so a temp path with spaces still arrives whole as args(1).
            info.Arguments = CommandSwitch & " """ & workDirectory & """"

            Using renderer As New Process() With {.StartInfo = info}

                renderer.Start()

                ' The linked source ends the wait on either the caller's token or the 40-second
                ' timer. Both arrive as OperationCanceledException, so which one fired is decided
                ' after the kill.
                Dim link As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(token)
                Dim cancelled As Boolean = False

                Try
                    link.CancelAfter(TimeSpan.FromSeconds(40))

                    Try
                        Await renderer.WaitForExitAsync(link.Token).ConfigureAwait(False)

                    Catch ex As OperationCanceledException

                        If Not renderer.HasExited Then
                            renderer.Kill()
                        End If

                        cancelled = True
                    End Try

                    If cancelled Then

                        ' Waiting again after Kill lets the process finish exiting before the
                        ' outer Finally deletes its directory.
                        Await renderer.WaitForExitAsync().ConfigureAwait(False)

                        ' A caller cancellation is rethrown as cancellation; only a timeout alone
                        ' produces the error result below.
                        token.ThrowIfCancellationRequested()

                        Return New VdmMcpVisualizeRenderResult() With {.ErrorMessage = "Dashboard rendering exceeded 40 seconds and was stopped; the previous revision was retained."}
                    End If
                Finally
                    link.Dispose()
                End Try

                Dim result As String = Path.Combine(workDirectory, "result.json")

                ' A zero exit code without result.json also counts as failure, because Run writes
                ' that file as its last step.
                If renderer.ExitCode <> 0 OrElse Not File.Exists(result) Then
                    ' Only exit code &HC00000FD gets the stack-overflow hint; every other code
                    ' gets the generic one. X8 pads the hex, so exit code 1 prints as 0x00000001.
                    Dim reason As String = If(renderer.ExitCode = &HC00000FD, " Stack overflow: check data-item IDs and calculated expressions for cycles.", " Check the native dashboard XML and installed renderer dependencies.")
                    Return New VdmMcpVisualizeRenderResult() With {.ErrorMessage = "The isolated dashboard renderer exited with code 0x" & renderer.ExitCode.ToString("X8") & " before returning evidence." & reason & " The previous revision was retained."}
                End If

                ' Otherwise the child's JSON is returned as is, whether Success is True or it
                ' carries the child's own error message.
                Return JsonSerializer.Deserialize(Of VdmMcpVisualizeRenderResult)(Await Net48.ReadAllTextAsync(result, token).ConfigureAwait(False))
            End Using

        Finally

            ' IO and access errors during cleanup are ignored so they do not replace the result or
            ' exception already produced.
            Try
                Directory.Delete(workDirectory, True)
            Catch ex As IOException

            Catch ex As UnauthorizedAccessException

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs in the child process. Every exception is caught, so a failure reaches the caller as
    ''' ErrorMessage in result.json rather than through the exit code.
    ''' </summary>
    Friend Shared Sub Run(ByVal directory As String)
        Dim result As New VdmMcpVisualizeRenderResult()

        Try
            Dim data As New DataSet()
            data.ReadXml(Path.Combine(directory, "data.xml"), XmlReadMode.ReadSchema)

            Dim xml As String = File.ReadAllText(Path.Combine(directory, "dashboard.xml"))

            ' Only the first table of the data set is given to the dashboard.
            Using design As Dashboard = VdmMcpVisualizeNative.Load(xml, data.Tables(0))
                Using viewer As New DashboardViewer() With {.AsyncMode = False, .Size = New Size(1400, 900)}

                    If design.Items.Count = 0 Then
                        Throw New InvalidOperationException("Add dashboard items before rendering and saving a design.")
                    End If

                    Dim errors As New List(Of String)()

                    ' Load errors are collected, not raised, so every capture still runs; they are
                    ' checked once after all captures.
                    AddHandler viewer.DataLoadingError,
                        Sub(sender As Object, args As DataLoadingErrorEventArgs)
                            args.Handled = True

                            errors.AddRange(args.Errors.Select(Function(errorItem) errorItem.Error))
                        End Sub

                    viewer.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs
                    design.RequestParameters = False

                    ' The layout is saved before any data loads, and XmlDiagnostics compares the
                    ' submitted XML with that saved form.
                    result.DashboardXml = VdmMcpVisualizeNative.SaveLayout(design)
                    result.XmlDiagnostics = VdmMcpVisualizeXmlReview.Compare(xml, result.DashboardXml)

                    viewer.Dashboard = design
                    ' Reading Handle creates the control's window handle even though the viewer is
                    ' never shown; the value itself is not used.
                    Dim handle As IntPtr = viewer.Handle
                    viewer.ReloadData()

                    Dim initialState As String = design.CustomProperties.GetValue("Beltalor_InitialDashboardState_v1")

                    If Not String.IsNullOrWhiteSpace(initialState) Then
                        Dim state As New DevExpress.DashboardCommon.DashboardState()
                        ' DTDs and external resolution are disabled and input is capped at 48000
                        ' characters, because the state text comes from the submitted dashboard.
                        Dim settings As New System.Xml.XmlReaderSettings With {
                            .DtdProcessing = System.Xml.DtdProcessing.Prohibit,
                            .XmlResolver = Nothing,
                            .MaxCharactersInDocument = 48000
                        }

                        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create((New StringReader(initialState)), settings)
                            state.LoadFromXml(System.Xml.Linq.XDocument.Load(reader))
                        End Using

                        viewer.SetDashboardState(state)
                    End If

                    Dim evidence As New List(Of String)()
                    Capture(viewer, "Initial dashboard", result, evidence)

                    ' Each page of every tab container gets its own capture after the initial one.
                    ' For example, two containers with three pages each give seven images.
                    For Each item As TabContainerDashboardItem In design.Items.OfType(Of TabContainerDashboardItem)()

                        For Each page As DashboardTabPage In item.TabPages
                            SelectAncestors(viewer, item)
                            viewer.SetSelectedTabPage(page.ComponentName)
                            Capture(viewer, $"Tab {item.ComponentName}/{page.ComponentName} ({page.Name})", result, evidence)
                        Next
                    Next

                    ' This is checked after all captures, so a load error discards every image and
                    ' the Catch replaces the result.
                    If errors.Count > 0 Then
                        Throw New InvalidOperationException($"Native data loading failed: {String.Join("; ", errors.Distinct())}")
                    End If

                    evidence.Add("All tab pages were rendered individually from bounded preview rows. Other filter/drill-down combinations and full-query totals are unverified. Exact bindings, aggregation, formats, native filters and interactions are in dashboard_xml. Filter qualification counts are not independently verified. No claim of QuaneVo compatibility.")
                    result.Evidence = String.Join(vbLf, evidence)
                    result.Success = True
                End Using
            End Using
        Catch ex As Exception

            result = New VdmMcpVisualizeRenderResult() With {.ErrorMessage = "Native dashboard validation/rendering failed: " & ex.Message}
        End Try

        File.WriteAllText(Path.Combine(directory, "result.json"), JsonSerializer.Serialize(result))
    End Sub

    ''' <summary>
    ''' Recurses up ParentContainer to the top, then selects pages on the way back down, so outer
    ''' pages are chosen before inner ones. Containers that are not tab pages are passed through
    ''' without being selected.
    ''' </summary>
    Private Shared Sub SelectAncestors(ByVal viewer As DashboardViewer, ByVal item As DashboardItem)
        Dim container As IDashboardItemContainer = item.ParentContainer

        If container IsNot Nothing Then
            SelectAncestors(viewer, DirectCast(container, DashboardItem))
            Dim page As DashboardTabPage = TryCast(container, DashboardTabPage)

            If page IsNot Nothing Then viewer.SetSelectedTabPage(page.ComponentName)
        End If
    End Sub

    ''' <summary>
    ''' Adds one PNG, then native data evidence for every data item in the dashboard, tagged with
    ''' that image's 1-based number.
    ''' </summary>
    Private Shared Sub Capture(ByVal viewer As DashboardViewer, ByVal label As String, ByVal result As VdmMcpVisualizeRenderResult, ByVal evidence As List(Of String))
        Using stream As New MemoryStream()

            viewer.ExportToImage(
                stream,
                New DashboardImageExportOptions() With {
                    .Format = DashboardExportImageFormat.Png,
                    .ExportFilters = True,
                    .ShowTitle = DevExpress.Utils.DefaultBoolean.True})

            stream.Position = 0

            Using preview As Image = Image.FromStream(stream)

                ' A preview narrower or shorter than 16 pixels counts as empty output and fails
                ' the whole render.
                If preview.Width < 16 OrElse preview.Height < 16 Then
                    Throw New InvalidOperationException("The native dashboard export contains no usable visual evidence.")
                End If

                ' Images.Count + 1 is the number this image will get, since it is added below; the
                ' initial capture is 1.
                evidence.Add($"Image {result.Images.Count + 1}: {label}; {preview.Width} x {preview.Height} pixels.")
            End Using

            ' The limit is 8 × 1024 × 1024 = 8388608 bytes of PNG. Larger output fails rather than
            ' being truncated.
            If stream.Length > 8 * 1024 * 1024 Then
                Throw New InvalidOperationException("Dashboard preview image exceeds 8 MiB.")
            End If

            result.Images.Add(stream.ToArray())

        End Using

        ' Every data item is queried after every capture, not only those on the selected page. A
        ' Nothing result aborts the render.
        For Each item As DataDashboardItem In viewer.Dashboard.Items.OfType(Of DataDashboardItem)()
            Dim data As MultiDimensionalData = viewer.GetItemData(item.ComponentName)

            If data Is Nothing Then
                Throw New InvalidOperationException($"Native data is unavailable for {item.ComponentName}")
            End If

            ' Images.Count now includes the image just added, so it equals that image's number.
            result.NativeDataEvidence.Add(VdmMcpVisualizeEvidence.Capture(data, item, result.Images.Count))

            evidence.Add(
                JsonSerializer.Serialize(New With {
                    .Image = result.Images.Count,
                    .Item = item.ComponentName,
                    .DataSource = item.DataSource.Name,
                    .FilterString = item.FilterString,
                    .VisibleDataFilterString = item.VisibleDataFilterString,
                    .RootTotals = data.GetMeasures().Select(Function(measure As MeasureDescriptor) New With {
                        .DataMember = measure.DataMember,
                        .SummaryType = measure.SummaryType.ToString(),
                        .Value = data.GetValue(measure)?.Value}).ToArray(),
                    .Note = "Native root totals for this bounded-preview interaction state; missing/null values are unverified, not zero. See native_data_evidence for grouped chart/grid cells and coverage."}))

        Next
    End Sub
End Class
