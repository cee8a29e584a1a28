' Captures PNG previews of the dashboard designer for a Visualize Designer request, and commits or
' discards candidate dashboards held by the form. Capture exports the designer's dashboard first.
' If that image is under 16 pixels on a side and the dashboard has no items, capture renders a
' hidden viewer instead. Commit looks up a candidate by id, lets it apply itself to the live
' dashboard with a refresh callback, and drops it only when a result comes back. Capture and
' commit first check the ownsHost callback, so a superseded request stops before touching the
' designer.
Option Compare Text

Imports DevExpress.DashboardWin
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin.Native
Imports System.IO
Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.Mvvm
Imports DevExpress.Spreadsheet
Imports DevExpress.DataAccess.Native
Imports System.ComponentModel
Imports DevExpress.DataAccess.BigData
Imports DevExpress.XtraBars
Imports DevExpress.XtraSpreadsheet
Imports System.Text
Imports DevExpress.DataAccess.DashboardParameters
Imports DevExpress.Utils.Frames
Imports DevExpress.DataProcessing
Imports System.Drawing.Imaging
Imports Microsoft.Extensions.AI

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost
    Implements IVisualizeDesignerRequestPublicationHost
    Implements IVisualizeDesignerProgressHost
    Implements IVisualizeDesignerBridgitHost
    Implements IVisualizeDesignerCancellableHost

    'Bu yordam tasarımcı tarafından gereklidir.

    Private Sub CaptureVisualizeDesignerImage(images As List(Of Byte()), label As String, evidence As StringBuilder, cancellationToken As System.Threading.CancellationToken, ownsHost As Func(Of Boolean))
        ' Both checks run before exporting, so a cancelled or superseded request throws
        ' OperationCanceledException instead of adding an image.
        cancellationToken.ThrowIfCancellationRequested()
        If Not ownsHost() Then Throw New OperationCanceledException("The Visualize Designer request changed.", cancellationToken)
        Using imageStream As New MemoryStream()
            DashboardDesigner1.ExportToImage(imageStream, New DashboardImageExportOptions() With {.Format = DashboardExportImageFormat.Png, .ExportFilters = True, .ShowTitle = DefaultBoolean.True})
            If imageStream.Length = 0 Then Throw New InvalidOperationException("The dashboard preview produced no image.")
            imageStream.Position = 0
            ' The image is decoded only to read its size and is then disposed; for example, a 1200
            ' x 10 export counts as having no visual.
            Dim hasNativeVisual = False
            Using nativeImage = Image.FromStream(imageStream)
                hasNativeVisual = nativeImage.Width >= 16 AndAlso nativeImage.Height >= 16
            End Using
            If Not hasNativeVisual Then
                ' The viewport fallback is allowed only for an empty dashboard; a blank export of
                ' a dashboard with items is an error.
                If DashboardDesigner1.Dashboard.Items.Count > 0 Then Throw New InvalidOperationException("The native dashboard export contains no usable visual evidence for its items.")
                ' Truncating drops the native bytes, so the stream holds only the viewport PNG.
                imageStream.SetLength(0)
                CaptureVisualizeDesignerViewport(imageStream)
                label += " (native viewport; the dashboard export had no visible content)"
            End If

            ' Rewinding is required because decoding or saving leaves the position elsewhere; the
            ' size check then applies to whichever image ended up in the stream.
            imageStream.Position = 0
            Using previewImage = Image.FromStream(imageStream)
                If previewImage.Width < 16 OrElse previewImage.Height < 16 Then Throw New InvalidOperationException("The dashboard preview has no usable visual evidence.")

                ' The number is taken before the add, so the first capture is labelled Image 1,
                ' matching its index plus one.
                evidence.AppendLine($"Image {images.Count + 1}: {label}; {previewImage.Width} x {previewImage.Height} pixels.")
            End Using
            ' ToArray copies the whole buffer whatever the current position.
            images.Add(imageStream.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' The form is invisible through zero opacity and kept off the taskbar, so the viewer gets a
    ''' real 1200 x 800 layout without showing a window. The viewer is docked to fill the form and
    ''' shares the designer's Dashboard object.
    ''' </summary>
    Private Sub CaptureVisualizeDesignerViewport(output As Stream)
        Using captureForm As New Form() With {
            .ShowInTaskbar = False,
            .Opacity = 0,
            .ClientSize = New Size(1200, 800)
        }
            Using viewer As New DevExpress.DashboardWin.DashboardViewer() With {
                .AsyncMode = False,
                .Dock = DockStyle.Fill
            }
                viewer.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs
                viewer.Dashboard = DashboardDesigner1.Dashboard
                captureForm.Controls.Add(viewer)
                captureForm.Show()
                ' With AsyncMode off, ReloadData finishes before drawing. DoEvents lets pending
                ' layout and paint messages run, so DrawToBitmap captures the rendered content.
                viewer.ReloadData()
                Application.DoEvents()
                viewer.Refresh()
                Using viewportBitmap = New Bitmap(viewer.ClientSize.Width, viewer.ClientSize.Height)
                    viewer.DrawToBitmap(viewportBitmap, New Rectangle(Point.Empty, viewer.ClientSize))
                    viewportBitmap.Save(output, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using
        End Using
    End Sub

    Private Async Function IVisualizeDesignerPreviewHost_CommitAsync(candidateId As String, cancellationToken As System.Threading.CancellationToken, ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult) Implements IVisualizeDesignerPreviewHost.CommitAsync
        Return Await CommitVisualizeDesignerOnUiAsync(candidateId, cancellationToken, ownsHost)
    End Function

    ''' <summary>
    ''' Returns True only for a NullReferenceException whose throwing method is GetItemContentType
    ''' on the DevExpress RefreshManager type; both the type's full name and the method name must
    ''' match.
    ''' </summary>
    Private Shared Function IsSilentVisualizeDesignerRefreshException(ex As Exception) As Boolean
        Dim target = ex?.TargetSite
        Return TypeOf ex Is NullReferenceException AndAlso target IsNot Nothing _
            AndAlso target?.DeclaringType?.FullName = "DevExpress.DashboardCommon.Native.RefreshManager" _
            AndAlso target.Name = "GetItemContentType"
    End Function

    Private Async Function CommitVisualizeDesignerOnUiAsync(candidateId As String, cancellationToken As System.Threading.CancellationToken, ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult)
        ' A disposed or disposing form, or lost ownership, is reported as cancellation rather than
        ' failure.
        If Me.IsDisposed OrElse Me.Disposing OrElse Not ownsHost() Then
            Throw New OperationCanceledException("The Visualize Designer request changed.", cancellationToken)
        End If
        Dim candidate As VisualizeDesignerCandidate = Nothing
        ' A blank id, or one already discarded or cleared, means the candidate is no longer
        ' available for integration.
        If String.IsNullOrWhiteSpace(candidateId) OrElse Not visualizeDesignerCandidates.TryGetValue(candidateId, candidate) Then Throw New InvalidOperationException("The candidate dashboard changed before integration.")
        If candidate.ImmutableDashboard Is Nothing Then Throw New InvalidOperationException("The candidate dashboard is unavailable.")

        ' The candidate decides whether it still targets the live dashboard. A Nothing result
        ' leaves it stored, so a later commit can retry.
        Dim result = Await candidate.ApplyIfStillTargetAsync(DashboardDesigner1.Dashboard, AddressOf RefreshCommittedVisualizeDesignerAsync, cancellationToken)

        If result IsNot Nothing Then visualizeDesignerCandidates.Remove(candidateId)
        Return result
    End Function

    Private Sub IVisualizeDesignerPreviewHost_Discard(candidateId As String) Implements IVisualizeDesignerPreviewHost.Discard
        If Me.IsDisposed OrElse Me.Disposing Then Return
        ' Discard may be called off the UI thread, so removal is marshalled with BeginInvoke to
        ' keep candidate access on the UI thread; it does nothing once the form is disposed.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() visualizeDesignerCandidates.Remove(candidateId))
        Else
            visualizeDesignerCandidates.Remove(candidateId)
        End If
    End Sub

    Private Sub ClearVisualizeDesignerCandidates()
        visualizeDesignerCandidates.Clear()
    End Sub

    Private Async Function IVisualizeDesignerRequestPublicationHost_PublishAsync(answer As String, contract As VisualizeDesignerAssistantContract, result As VisualizeDesignerApplyResult, cancellationToken As System.Threading.CancellationToken, ownsHost As Func(Of Boolean)) As Task Implements IVisualizeDesignerRequestPublicationHost.PublishAsync
        ' Publication is delegated with this form passed as the host.
        Await BridgitHelpFunctionsWF.RequestPublicationAsync(Me, answer, contract, result, cancellationToken, ownsHost)
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
