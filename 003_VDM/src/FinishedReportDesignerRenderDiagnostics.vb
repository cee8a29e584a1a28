' Watches a report while it renders and keeps a running snapshot of where rendering is. The
' constructor hooks each chart's print events and the report's row-change event, and every hook
' updates the shared State and calls Publish. Publish stamps elapsed time, page count, private
' memory and GDI handles, then hands State to the process-wide Progress sink. Failed turns an
' exception into an apply result naming the last marked phase and component, and Dispose detaches
' the same delegates the constructor attached.
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports System.Runtime.InteropServices

''' <summary>
'''     Observes native rendering so a hang names the failing phase and exposes repeated setup or process growth.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerRenderDiagnostics
    Implements IDisposable

    ''' <summary>
    ''' Process-wide sinks shared by every instance; when one is Nothing, Publish and Failed skip
    ''' that call.
    ''' </summary>
    Friend Shared Property Progress() As Action(Of FinishedReportDesignerRenderFailure)
    Friend Shared Property LogException As Action(Of Exception)

    Friend ReadOnly State As FinishedReportDesignerRenderFailure = New FinishedReportDesignerRenderFailure
    Friend ReadOnly Evidence As List(Of Object) = New List(Of Object)
    Private ReadOnly report As XtraReport
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly charts As List(Of XRChart)
    ''' <summary>
    ''' Handlers are kept in fields so Dispose can remove exactly these delegate instances; fresh
    ''' lambdas would not match and would stay attached.
    ''' </summary>
    Private ReadOnly before As BeforePrintEventHandler
    Private ReadOnly after As EventHandler
    Private ReadOnly rowChanged As DataSourceRowEventHandler

    Friend Sub New(owner As XtraReport)
        report = owner
        charts = FinishedReportDesignerNativeBuilder.AllControls(owner).OfType(Of XRChart)().ToList()
        before = Sub(sender, args)
                     Dim chart = CType(sender, XRChart)
                     Mark("chart.render", chart.Name)
                 End Sub
        after = Sub(sender, args)
                    Dim chart = CType(sender, XRChart)
                    Dim render = FinishedReportDesignerChartRenderScope.ForReport(owner)
                    ' Each chart completion adds one tuple: name, tag, elapsed seconds, rows so
                    ' far, pages, per-series point counts, and the render scope's table-copy and
                    ' row-visit counters. Repeated setup shows up as these counters growing from
                    ' one chart to the next.
                    Evidence.Add((chart.Name, "chart.completed", clock.Elapsed.TotalSeconds, State.RowsVisited,
                                  owner.Pages.Count, chart.Series.Cast(Of Series)().Select(Function(series) series.Points.Count).ToArray(),
                                  render.TableCopies, render.FilterRowVisits, render.ProjectionRowVisits))
                    Mark("document.render")
                End Sub

        rowChanged = Sub(sender, args)
                         State.RowsVisited += 1
                         ' Publishing on every row would query the process and call the sink far
                         ' too often. This fires only at rows 10000, 20000 and so on, so at row
                         ' 9999 nothing is published.
                         If State.RowsVisited Mod 10000 = 0 Then
                             Publish()
                         End If
                     End Sub
        For Each chart In charts
            AddHandler chart.BeforePrint, before
            AddHandler chart.AfterPrint, after
        Next
        AddHandler report.DataSourceRowChanged, rowChanged
    End Sub

    <DllImport("user32.dll", EntryPoint:="GetGuiResources")>
    Private Shared Function GetGuiResources(process As IntPtr, flags As UInteger) As UInteger
    End Function

    Friend Sub Mark(phase As String, Optional component As String = "report")
        State.Phase = phase
        State.Component = component
        Publish()
    End Sub

    Private Sub Publish()
        State.ElapsedSeconds = clock.Elapsed.TotalSeconds
        State.Pages = report.Pages.Count
        Using current = Process.GetCurrentProcess()
            State.PrivateBytes = current.PrivateMemorySize64
            ' user32's GDI handle count is had on Windows only; elsewhere it stays 0.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then State.GdiHandles = GetGuiResources(current.Handle, 0)
        End Using
        Progress?.Invoke(State)
    End Sub

    Friend Function Failed(ex As Exception) As FinishedReportDesignerApplyResult
        ' Publish runs before the exception fields are set, so the sink sees the final phase and
        ' counters without the exception; the returned result carries both.
        Publish()
        State.ExceptionType = ex.GetType().FullName
        State.Message = ex.Message
        LogException?.Invoke(ex)
        Return New FinishedReportDesignerApplyResult With {
            .ErrorMessage = $"{State.Phase} failed at '{State.Component}': {ex.Message}",
            .RenderFailure = State,
            .RenderDiagnostics = Evidence.ToList(),
            .LocalExceptionStack = ex.ToString()
        }
    End Function

    ''' <inheritdoc />
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each chart In charts
            RemoveHandler chart.BeforePrint, before
            RemoveHandler chart.AfterPrint, after
        Next
        RemoveHandler report.DataSourceRowChanged, rowChanged
    End Sub
End Class
