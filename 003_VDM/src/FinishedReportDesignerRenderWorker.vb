' Runs a candidate report render in a separate copy of the executable and reads the outcome back
' through files in a temporary folder. On the parent side, ValidateAsync writes request.json,
' starts the child with CommandSwitch and the request path, and waits. On the child side, Run
' rebuilds and renders the report and writes result.json, along with progress.json snapshots and
' failure.txt. On timeout the parent kills the child and builds its failure from the last progress
' snapshot. Option Compare Text makes String comparisons in this file ignore case.
Option Compare Text

Imports System.IO
Imports System.Text.Json

''' <summary>
''' Executes candidate rendering away from the interactive report surface.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerRenderWorker
    Friend Const CommandSwitch As String = "--bridgit-report-render-check"

    ''' <summary>
    ''' Renders from a detached process so a hung template cannot trap Bridgit.
    ''' </summary>
    Friend Shared Async Function ValidateAsync(report As DevExpress.XtraReports.UI.XtraReport, brief As FinishedReportDesignerBrief, cancellationToken As System.Threading.CancellationToken, Optional timeoutSeconds As Integer = 0) As Task(Of FinishedReportDesignerApplyResult)
        ' The child is looked for as an .exe with the same name beside this assembly; if none
        ' exists, the method returns an error before creating any folder.
        Dim assemblyPath = Path.ChangeExtension(GetType(FinishedReportDesignerRenderWorker).Assembly.Location, ".exe")
        If Not File.Exists(assemblyPath) Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The candidate render executable is unavailable; the active report was not changed."}
        ' A new GUID per call keeps concurrent validations from sharing request, progress or
        ' result files.
        Dim workDirectory = Path.Combine(Path.GetTempPath(), "PELLANIA-Bridgit-Render-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(workDirectory)
        Try
            ' A report whose DataSource is not a DataSet is captured against an empty DataSet.
            Dim runtimeData = If(TryCast(report.DataSource, DataSet), New DataSet()), data = FinishedReportDesignerBoundData.Capture(report, runtimeData, runtimeData)
            Dim requestValue = New FinishedReportRenderRequest With {
                .Layout = FinishedReportDesignerContextService.ExportLayout(report),
                .Bindings = data.ToScriptWorkerState(), .Brief = brief
            }
            Dim requestPath = Path.Combine(workDirectory, "request.json")
            Await Net48.WriteAllTextAsync(requestPath, JsonSerializer.Serialize(requestValue), cancellationToken).ConfigureAwait(False)
            Dim startInfo As New ProcessStartInfo(assemblyPath) With {.UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = Path.GetDirectoryName(assemblyPath)}
            startInfo.Arguments = CommandSwitch & " """ & requestPath & """"
            Using child As New Process With {.StartInfo = startInfo}
                child.Start()
                Using timeoutSource = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                    ' A timeoutSeconds of zero or less sets no deadline, so only the caller's
                    ' token can end the wait early.
                    If timeoutSeconds > 0 Then timeoutSource.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
                    Dim timedOut = False
                    Try
                        Await child.WaitForExitAsync(timeoutSource.Token).ConfigureAwait(False)
                    Catch ex As OperationCanceledException
                        ' A deadline and a caller cancellation both land here; the child is killed
                        ' only if it has not already exited on its own.
                        If Not child.HasExited Then child.Kill()
                        timedOut = True
                    End Try
                    If timedOut Then
                        ' Waiting again lets the killed process finish exiting before its files
                        ' are read or the folder is deleted.
                        Await child.WaitForExitAsync().ConfigureAwait(False)
                        ' If the caller cancelled, that takes precedence over the timeout report,
                        ' and OperationCanceledException propagates.
                        cancellationToken.ThrowIfCancellationRequested()
                        Dim progress As FinishedReportDesignerRenderFailure = Nothing
                        Dim progressPath = Path.Combine(workDirectory, "progress.json")
                        Try
                            ' progress.json holds only the latest Publish snapshot and may be
                            ' half-written if the child was killed mid-write, so read or parse
                            ' failures fall back to an empty failure.
                            If File.Exists(progressPath) Then progress = JsonSerializer.Deserialize(Of FinishedReportDesignerRenderFailure)(File.ReadAllText(progressPath))
                        Catch ex As Exception
                        End Try
                        If progress Is Nothing Then progress = New FinishedReportDesignerRenderFailure
                        progress.ExceptionType = GetType(TimeoutException).FullName
                        ' With a 30-second limit the message reads "exceeded 30 seconds"; the
                        ' error text then adds the last phase, component, row count and page count
                        ' from the snapshot.
                        progress.Message = $"Candidate execution exceeded {timeoutSeconds} seconds and was stopped; no partial document was accepted."
                        Return New FinishedReportDesignerApplyResult With {
                            .RenderFailure = progress,
                            .ErrorMessage = $"{progress.Phase} at '{progress.Component}': {progress.Message} Observed {progress.RowsVisited} row transitions and {progress.Pages} pages. Change the failed execution strategy while preserving chart meanings; the active report was not changed."
                        }
                    End If
                End Using
                Dim resultPath = Path.Combine(workDirectory, "result.json")
                ' A non-zero exit code and a missing result.json are both reported as the same
                ' generic failure.
                If child.ExitCode <> 0 OrElse Not File.Exists(resultPath) Then Return New FinishedReportDesignerApplyResult With {.ErrorMessage = "The detached render process failed before producing validation evidence; the active report was not changed."}
                Dim result = JsonSerializer.Deserialize(Of FinishedReportDesignerApplyResult)(Await Net48.ReadAllTextAsync(resultPath, cancellationToken).ConfigureAwait(False), FinishedReportDesignerBridgitRegistry.JsonOptions)
                Dim failurePath = Path.Combine(workDirectory, "failure.txt")
                ' When the child wrote failure.txt, its contents replace the stack in the
                ' deserialized result.
                If File.Exists(failurePath) Then result.LocalExceptionStack = Await Net48.ReadAllTextAsync(failurePath, cancellationToken).ConfigureAwait(False)
                Return result
            End Using
        Finally
            Try
                ' Cleanup is best effort: IO and access errors are swallowed so they cannot hide
                ' the result or exception already in flight.
                Directory.Delete(workDirectory, True)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Child-side entry point: every outcome, including a caught exception, ends with result.json
    ''' written beside the request, which is the file ValidateAsync reads.
    ''' </summary>
    Friend Shared Sub Run(requestPath As String)
        Dim result As FinishedReportDesignerApplyResult
        Try
            Dim request = JsonSerializer.Deserialize(Of FinishedReportRenderRequest)(File.ReadAllText(requestPath), FinishedReportDesignerBridgitRegistry.JsonOptions)
            Dim data = FinishedReportDesignerBoundData.FromScriptWorkerState(request.Bindings)
            ' Candidate scripts are generated presentation code, not traders' source, so their loops can
            ' reach report data without abusing the interactive server's deliberately lower beginner budget.
            DevExpress.XtraReports.Security.ScriptPermissionManager.GlobalInstance =
                New DevExpress.XtraReports.Security.ScriptPermissionManager(DevExpress.XtraReports.Security.ExecutionMode.Unrestricted)
            FinishedReportDesignerRenderDiagnostics.Progress = Sub(state) File.WriteAllText(Path.Combine(Path.GetDirectoryName(requestPath), "progress.json"), JsonSerializer.Serialize(state))
            FinishedReportDesignerRenderDiagnostics.LogException = Sub(ex) File.WriteAllText(Path.Combine(Path.GetDirectoryName(requestPath), "failure.txt"), ex.ToString())

            Using report = FinishedReportDesignerNativeBuilder.CloneReport(request.Layout, data.ScriptWorkerRootData(), data)
                ' Fingerprinting the bound query data before and after the render lets a render
                ' that changes its inputs be rejected even if it otherwise succeeded.
                Dim queriesBefore = FinishedReportDesignerBoundData.Capture(report, data.ScriptWorkerRootData(), data.ScriptWorkerRootData()).QueryDataFingerprint()
                result = FinishedReportDesignerValidator.ValidateAndRenderWithBrief(report, System.Threading.CancellationToken.None, request.Brief)
                If result.Success AndAlso Not String.IsNullOrWhiteSpace(report.ScriptsSource) Then
                    ' A second render runs only when the first succeeded and the report has script
                    ' source. It catches scripts whose output depends on state left by an earlier
                    ' build, and its outcome replaces the first.
                    result = FinishedReportDesignerValidator.ValidateAndRenderWithBrief(report, System.Threading.CancellationToken.None, request.Brief)
                    result.ScriptEvidence.Add((result.Success, "Two fresh builds of the same supplied candidate data; no claim about future datasets or unobserved script branches."))
                End If
                Dim queriesAfter = FinishedReportDesignerBoundData.Capture(report, data.ScriptWorkerRootData(), data.ScriptWorkerRootData()).QueryDataFingerprint()
                If queriesBefore <> queriesAfter Then result = New FinishedReportDesignerApplyResult With {.ErrorMessage = "Candidate rendering modified its supplied query data or binding; the active report was not changed."}
            End Using
        Catch ex As Exception
            ' Exceptions caught here are written to failure.txt directly, so the parent attaches
            ' their stack as well.
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(requestPath), "failure.txt"), ex.ToString())
            result = New FinishedReportDesignerApplyResult With {
                .ErrorMessage = "Candidate render failed: " & ex.Message,
                .RenderFailure = New FinishedReportDesignerRenderFailure With {
                    .ExceptionType = ex.GetType().FullName,
                    .Message = ex.Message
                }
            }
        End Try

        ' This write sits outside the Try, so if it fails no result.json exists, and the parent
        ' treats the child as failed.
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(requestPath), "result.json"), JsonSerializer.Serialize(result, FinishedReportDesignerBridgitRegistry.JsonOptions))
    End Sub
End Class

''' <summary>
''' JSON payload from ValidateAsync to Run: the exported layout bytes, the captured binding state
''' and the brief.
''' </summary>
Friend Class FinishedReportRenderRequest
    Public Property Layout As Byte()
    Public Property Bindings As FinishedReportScriptBindingState
    Public Property Brief As FinishedReportDesignerBrief
End Class
