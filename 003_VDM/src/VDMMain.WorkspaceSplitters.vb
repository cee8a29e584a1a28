' Keeps the main form's workspace splitters at sensible positions and handles several MDX tree and
' pivot events. Splitter refreshes are posted back to the UI thread through BeginInvoke, capped by
' a depth counter. The queued callback chooses the linking or parameters routine from the selected
' navigation page. The linking splitter is stored as a fraction of its container's width: user
' drags record it, and code-driven moves set suppressWorkspaceSplitterRatioCapture so they are not
' recorded. The parameter page splitters are each set once, guarded by flags, using DPI-scaled
' pixel minimums and ClampSplitterPosition.
Option Compare Text

Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports DevExpress.Data
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.Utils.Text
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraTab
Imports DevExpress.XtraCharts
Imports VDM.Designer

Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.API.Word
Imports DevExpress.AIIntegration.Chat
Imports DevExpress.Printing.BrickExporters
Imports DevExpress.Utils.ToolTipAnchor
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraBars
Imports System.Collections.Generic
Imports System.CodeDom
Imports VDMCore.Classes
Imports DevExpress.XtraVerticalGrid.ViewInfo
Imports DevExpress.AIIntegration.WinForms.Window
Imports Microsoft.Extensions.DependencyInjection
Imports DevExpress.XtraReports.UserDesigner
Imports System.Windows.Markup
Imports DevExpress.AIIntegration.Ribbon
Imports VDMCore
Imports DevExpress.AIIntegration.WinForms.Model
Imports DevExpress.XtraTreeList
Imports System.Runtime.Serialization.Formatters.Binary
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraEditors.TextEditController
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraBars.Docking
Imports VDMCore.AttributeEdit.Attributes
Imports System.Web.UI
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraLayout
Imports DevExpress.Utils.VisualEffects
Imports System.Drawing.Printing
Imports VDMEncryption
Imports VDMOfficeIntegration.Classes
Imports DevExpress.XtraLayout.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports Microsoft.Data.SqlClient

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Posts RefreshActiveWorkspaceSplitters to the form's message queue, so it runs after the
    ''' current message has been handled rather than in the middle of a resize.
    ''' </summary>
    Private Sub QueueWorkspaceSplitterRefresh()
        ' BeginInvoke needs a window handle, so nothing is posted before the handle exists or
        ' after the form is disposed.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Return
        End If

        Try
            ' The counter goes up here and down in RefreshActiveWorkspaceSplitters, so at most
            ' five refreshes are pending at once: depths 0 through 4 still post, and depth 5
            ' stops.
            If workspaceSplitterRefreshDepth > 4 Then
                Return
            End If

            workspaceSplitterRefreshDepth += 1
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf RefreshActiveWorkspaceSplitters))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The counter is lowered first, before anything that could throw. It is only lowered while
    ''' above zero, so a direct call never drives it negative.
    ''' </summary>
    Private Sub RefreshActiveWorkspaceSplitters()
        Try
            If workspaceSplitterRefreshDepth > 0 Then
                workspaceSplitterRefreshDepth -= 1
            End If

            ' Only the linking and parameters pages have splitters handled here; any other
            ' selected page makes this a no-op.
            If NavigationFrameMain Is Nothing Then
                Return
            ElseIf NavigationFrameMain.SelectedPage Is NavPageLinking Then
                SetLinkingSplitter()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageViewParameters Then
                SetParameterSplitter()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forces layout from the dock host inward to its content host, then on the outer panels and
    ''' the navigation frame. Each control is skipped when it is null or disposed, and any exception
    ''' is swallowed.
    ''' </summary>
    Private Sub RefreshWorkspaceLayoutAfterDockResize()
        Try
            If tablesFieldsDockHost IsNot Nothing AndAlso Not tablesFieldsDockHost.IsDisposed Then
                tablesFieldsDockHost.SuspendLayout()
                Try
                    tablesFieldsDockHost.PerformLayout()
                Finally
                    ' ResumeLayout sits in Finally so layout is never left suspended if
                    ' PerformLayout throws; passing True runs any layout still pending.
                    tablesFieldsDockHost.ResumeLayout(True)
                End Try
                ' Update repaints the invalidated areas of the dock host at once instead of
                ' waiting for the next paint message.
                tablesFieldsDockHost.Update()
            End If

            If tablesFieldsContentHost IsNot Nothing AndAlso Not tablesFieldsContentHost.IsDisposed Then
                tablesFieldsContentHost.SuspendLayout()
                Try
                    tablesFieldsContentHost.PerformLayout()
                Finally
                    tablesFieldsContentHost.ResumeLayout(True)
                End Try
            End If

            If PanelControl2 IsNot Nothing AndAlso Not PanelControl2.IsDisposed Then
                PanelControl2.PerformLayout()
                ' Invalidate(True) also invalidates the child controls, so nested editors repaint
                ' at their new sizes.
                PanelControl2.Invalidate(True)
            End If

            If PanelControl9 IsNot Nothing AndAlso Not PanelControl9.IsDisposed Then
                PanelControl9.PerformLayout()
                PanelControl9.Invalidate(True)
            End If

            If NavigationFrameMain IsNot Nothing AndAlso Not NavigationFrameMain.IsDisposed Then
                NavigationFrameMain.PerformLayout()
                NavigationFrameMain.Invalidate(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gives three panels a third of PanelControl9's height each. The Double quotient is rounded
    ''' when it is stored in the Integer Height, so 500 / 3 = 166.67 gives 167 per panel, 501 in
    ''' total.
    ''' </summary>
    Private Sub SetFSGSSplitters()
        PanelControl5.Height = PanelControl9.Height / 3
        PanelControl16.Height = PanelControl9.Height / 3
        PanelControl3.Height = PanelControl9.Height / 3
    End Sub
    ''' <summary>
    ''' The header layout is refreshed first, then the main and nested splitters. Each Apply step
    ''' sets its splitter only on its first successful run, so later calls leave user-dragged
    ''' positions alone.
    ''' </summary>
    Private Sub SetParameterSplitter()
        Try
            If SplitContainterParameters Is Nothing OrElse SplitContainterParameters.IsDisposed Then
                Return
            End If

            RefreshParameterPagesHeaderLayout()
            ApplyInitialParameterSplitterPosition()
            ApplyDefaultParameterLibrarySplitter()
            ApplyDefaultVariableFilterLibrarySplitter()
            ApplyDefaultParameterDescriptionSplitter()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Captures a ratio from the current layout only when none is stored yet, then restores it with
    ''' unscaled minimums of 360 px on the left and 280 px on the right.
    ''' </summary>
    Private Sub SetLinkingSplitter()
        Try
            If SplitContainerControl12 Is Nothing OrElse SplitContainerControl12.IsDisposed Then
                Return
            End If

            EnsureWorkspaceSplitterRatios()
            ' Example: width 1000 and ratio 0.4 give 400, which lies in 360..720 and is kept;
            ' width 600 is too small for 360 + 280, so the splitter goes to 300.
            RestoreSplitterPositionFromRatio(SplitContainerControl12, linkingSplitterRatio, 360, 280)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the parameters page is re-laid out here. A null NavigationFrameMain throws, and the
    ''' exception is swallowed.
    ''' </summary>
    Private Sub AdjustLayoutForBuilderChat()
        Try
            If NavigationFrameMain.SelectedPage Is NavPageViewParameters Then
                SetParameterSplitter()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records a drag by the user with force = True, so it overwrites the stored ratio. The handler
    ''' returns early while code is moving a splitter under the suppress flag.
    ''' </summary>
    Private Sub WorkspaceSplitterPositionChanged(sender As Object, e As EventArgs)
        If suppressWorkspaceSplitterRatioCapture Then
            Return
        End If

        Dim splitContainer As DevExpress.XtraEditors.SplitContainerControl = TryCast(sender, DevExpress.XtraEditors.SplitContainerControl)
        If splitContainer IsNot Nothing Then
            CaptureWorkspaceSplitterRatio(splitContainer, True)
        End If
    End Sub

    ''' <summary>
    ''' Non-forced capture: an existing valid ratio is kept, and only a missing or invalid one is
    ''' taken from the current layout.
    ''' </summary>
    Private Sub EnsureWorkspaceSplitterRatios()
        CaptureWorkspaceSplitterRatios()
    End Sub

    ''' <summary>
    ''' SplitContainerControl12 is the only container whose ratio is stored. If the container is
    ''' unsized, the NaN result stays invalid, and a later call tries again.
    ''' </summary>
    Private Sub CaptureWorkspaceSplitterRatios(Optional force As Boolean = False)
        If SplitContainerControl12 IsNot Nothing Then
            If force OrElse Not IsValidSplitterRatio(linkingSplitterRatio) Then
                linkingSplitterRatio = CalculateSplitterRatio(SplitContainerControl12)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ratios that fail IsValidSplitterRatio are dropped, so a collapsed or unsized container never
    ''' overwrites a good stored ratio. Containers other than the linking one are ignored.
    ''' </summary>
    Private Sub CaptureWorkspaceSplitterRatio(splitContainer As DevExpress.XtraEditors.SplitContainerControl, Optional force As Boolean = False)
        If splitContainer Is Nothing OrElse splitContainer.IsDisposed Then
            Return
        End If

        Dim ratio As Double = CalculateSplitterRatio(splitContainer)
        If Not IsValidSplitterRatio(ratio) Then
            Return
        End If

        If splitContainer Is SplitContainerControl12 Then
            If force OrElse Not IsValidSplitterRatio(linkingSplitterRatio) Then
                linkingSplitterRatio = ratio
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns SplitterPosition divided by the width (or the height when horizontal is False),
    ''' clamped to 0..1. Example: position 450 in width 1200 gives 0.375. It returns NaN for a
    ''' disposed or zero-sized container.
    ''' </summary>
    Private Shared Function CalculateSplitterRatio(splitContainer As DevExpress.XtraEditors.SplitContainerControl, Optional horizontal As Boolean = True) As Double
        If splitContainer Is Nothing OrElse splitContainer.IsDisposed Then
            Return Double.NaN
        End If

        Dim containerLength As Integer = If(horizontal, splitContainer.Width, splitContainer.Height)
        If containerLength <= 0 Then
            Return Double.NaN
        End If

        Return Math.Max(0R, Math.Min(1R, CDbl(splitContainer.SplitterPosition) / CDbl(containerLength)))
    End Function

    ''' <summary>
    ''' Uses an open interval: 0 and 1 are rejected along with NaN, so a fully collapsed panel never
    ''' counts as a stored ratio.
    ''' </summary>
    Private Shared Function IsValidSplitterRatio(ratio As Double) As Boolean
        Return Not Double.IsNaN(ratio) AndAlso ratio > 0R AndAlso ratio < 1R
    End Function

    ''' <summary>
    ''' Moves the splitter to length times ratio, rounded and then clamped to the minimum panel
    ''' lengths. Nothing happens for a disposed container or one of zero size.
    ''' </summary>
    Private Sub RestoreSplitterPositionFromRatio(splitContainer As DevExpress.XtraEditors.SplitContainerControl, ratio As Double, minimumPanel1Length As Integer, minimumPanel2Length As Integer, Optional horizontal As Boolean = True)
        If splitContainer Is Nothing OrElse splitContainer.IsDisposed Then
            Return
        End If

        Dim containerLength As Integer = If(horizontal, splitContainer.Width, splitContainer.Height)
        If containerLength <= 0 Then
            Return
        End If

        If Not IsValidSplitterRatio(ratio) Then
            ' With no usable ratio, a position is only pulled back inside the minimums when it
            ' breaks them; no new ratio is invented.
            If NeedsSplitterCorrection(splitContainer, minimumPanel1Length, minimumPanel2Length, horizontal) Then
                ' The current position is passed, so SetSplitterPosition snaps it to the nearest
                ' allowed bound. This move is not wrapped in the suppress flag, so
                ' WorkspaceSplitterPositionChanged records the corrected ratio if it handles this
                ' container.
                SetSplitterPosition(splitContainer, splitContainer.SplitterPosition, minimumPanel1Length, minimumPanel2Length, horizontal)
            End If
            Return
        End If

        Dim desiredPosition As Integer = ClampSplitterPosition(containerLength, CInt(Math.Round(containerLength * ratio)), minimumPanel1Length, minimumPanel2Length)
        ' The assignment is skipped when the position already matches, which avoids a layout pass
        ' and a position-changed event.
        If splitContainer.SplitterPosition = desiredPosition Then
            Return
        End If

        ' Suppression stops the rounded, clamped position from being captured as a new ratio;
        ' Finally clears the flag even when the assignment throws. Math.Round rounds halves to
        ' even, so width 1001 with ratio 0.5 gives 500.
        suppressWorkspaceSplitterRatioCapture = True
        Try
            splitContainer.SplitterPosition = desiredPosition
        Finally
            suppressWorkspaceSplitterRatioCapture = False
        End Try
    End Sub

    ''' <summary>
    ''' The right panel must be at least 360 px wide, or wider when the header's measured minimum
    ''' plus a 24 px scaled margin needs more.
    ''' </summary>
    Private Function GetParameterRightPanelMinimumWidth() As Integer
        Return Math.Max(360, GetParameterPagesHeaderMinimumWidth() + GetScaledLength(24))
    End Function

    ''' <summary>
    ''' Sets the right panel to 437 scaled px, or to its minimum width if that is larger. Example at
    ''' 96 DPI with a 170 px label: the minimum is max(360, 236 + 24) = 360, so in width 1400 the
    ''' position is 1400 - 437 = 963, inside 360..1040.
    ''' </summary>
    Private Sub ApplyInitialParameterSplitterPosition()
        If parameterInitialSplitterApplied OrElse SplitContainterParameters Is Nothing OrElse SplitContainterParameters.IsDisposed Then
            Return
        End If

        ' Waits until the parameters page is selected. A null navigation frame does not block it.
        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage IsNot NavPageViewParameters Then
            Return
        End If

        Dim containerWidth As Integer = SplitContainterParameters.Width
        ' Zero width means the container has not been laid out. The applied flag stays False, so a
        ' later call tries again.
        If containerWidth <= 0 Then
            Return
        End If

        Dim rightPanelMinimumWidth As Integer = GetParameterRightPanelMinimumWidth()
        Dim desiredRightPanelWidth As Integer = Math.Max(GetScaledLength(437), rightPanelMinimumWidth)
        Dim desiredSplitterPosition As Integer = ClampSplitterPosition(containerWidth, containerWidth - desiredRightPanelWidth, 360, rightPanelMinimumWidth)
        ' The flag is set even when the position already matches, so this default is applied at
        ' most once.
        parameterInitialSplitterApplied = True
        If SplitContainterParameters.SplitterPosition <> desiredSplitterPosition Then
            suppressWorkspaceSplitterRatioCapture = True
            Try
                SplitContainterParameters.SplitterPosition = desiredSplitterPosition
            Finally
                suppressWorkspaceSplitterRatioCapture = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gives the upper panel 80% of the height, keeping at least 120 px above and 70 px below (both
    ''' scaled). Height 500 gives 400; height 180 is too small for 190, so the splitter goes to 90.
    ''' </summary>
    Private Sub ApplyDefaultParameterDescriptionSplitter()
        If parameterDescriptionSplitterApplied OrElse SplitContainerParameterDescription Is Nothing OrElse SplitContainerParameterDescription.IsDisposed Then
            Return
        End If

        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage IsNot NavPageViewParameters Then
            Return
        End If

        Dim containerHeight As Integer = SplitContainerParameterDescription.Height
        If containerHeight <= 0 Then
            Return
        End If

        ' Same suppress-and-restore pattern as the initial splitter. The flag is set before the
        ' move, so a failed assignment is not retried.
        Dim desiredSplitterPosition As Integer = ClampSplitterPosition(containerHeight, CInt(Math.Round(containerHeight * 0.8)), GetScaledLength(120), GetScaledLength(70))
        parameterDescriptionSplitterApplied = True
        If SplitContainerParameterDescription.SplitterPosition <> desiredSplitterPosition Then
            suppressWorkspaceSplitterRatioCapture = True
            Try
                SplitContainerParameterDescription.SplitterPosition = desiredSplitterPosition
            Finally
                suppressWorkspaceSplitterRatioCapture = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Splits the list and library 50/50 with at least 100 scaled px each; height 150 is too small
    ''' for 200, so the splitter goes to 75. There is no suppress flag here, and errors from the
    ''' assignment are swallowed.
    ''' </summary>
    Private Sub ApplyDefaultParameterLibrarySplitter()
        If parameterLibrarySplitterApplied OrElse parameterListLibrarySplit Is Nothing OrElse parameterListLibrarySplit.IsDisposed Then
            Return
        End If

        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage IsNot NavPageViewParameters Then
            Return
        End If

        Dim containerHeight As Integer = parameterListLibrarySplit.Height
        If containerHeight <= 0 Then
            Return
        End If

        Dim desiredSplitterPosition As Integer = ClampSplitterPosition(containerHeight, CInt(Math.Round(containerHeight * 0.5)), GetScaledLength(100), GetScaledLength(100))
        parameterLibrarySplitterApplied = True
        If parameterListLibrarySplit.SplitterPosition <> desiredSplitterPosition Then
            Try
                parameterListLibrarySplit.SplitterPosition = desiredSplitterPosition
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same 50/50 rule as the parameter library splitter, applied once to the variable filter list
    ''' and library.
    ''' </summary>
    Private Sub ApplyDefaultVariableFilterLibrarySplitter()
        If variableFilterLibrarySplitterApplied OrElse variableFilterListLibrarySplit Is Nothing OrElse variableFilterListLibrarySplit.IsDisposed Then
            Return
        End If

        If NavigationFrameMain IsNot Nothing AndAlso NavigationFrameMain.SelectedPage IsNot NavPageViewParameters Then
            Return
        End If

        Dim containerHeight As Integer = variableFilterListLibrarySplit.Height
        If containerHeight <= 0 Then
            Return
        End If

        Dim desiredSplitterPosition As Integer = ClampSplitterPosition(containerHeight, CInt(Math.Round(containerHeight * 0.5)), GetScaledLength(100), GetScaledLength(100))
        variableFilterLibrarySplitterApplied = True
        If variableFilterListLibrarySplit.SplitterPosition <> desiredSplitterPosition Then
            Try
                variableFilterListLibrarySplit.SplitterPosition = desiredSplitterPosition
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets both MinimumSize and Size of the page-count editor, so the header layout cannot shrink
    ''' it below the scaled width. The header panel's height follows DPI.
    ''' </summary>
    Private Sub RefreshParameterPagesHeaderLayout()
        If PanelControl10 Is Nothing OrElse PanelControl10.IsDisposed OrElse txtNumberOfParameterPages Is Nothing OrElse txtNumberOfParameterPages.IsDisposed Then
            Return
        End If

        Dim editorWidth As Integer = GetParameterPagesEditorWidth()
        txtNumberOfParameterPages.MinimumSize = New System.Drawing.Size(editorWidth, 0)
        txtNumberOfParameterPages.Size = New System.Drawing.Size(editorWidth, txtNumberOfParameterPages.Height)
        PanelControl10.Height = GetParameterPagesHeaderHeight()
        If parameterPagesHeaderLayout IsNot Nothing Then
            parameterPagesHeaderLayout.PerformLayout()
        End If
    End Sub

    ''' <summary>
    ''' Measures the label's text in its current font, with 170 px used when the label is missing.
    ''' Example: label 150, editor 34 and margin 32 give 216.
    ''' </summary>
    Private Function GetParameterPagesHeaderMinimumWidth() As Integer
        Dim labelWidth As Integer = 170
        If LabelControl17 IsNot Nothing Then
            labelWidth = TextRenderer.MeasureText(LabelControl17.Text, LabelControl17.Font).Width
        End If

        Return labelWidth + GetParameterPagesEditorWidth() + GetScaledLength(32)
    End Function

    ''' <summary>
    ''' The page-count editor is 34 px scaled by DPI: at 150% that is 51.
    ''' </summary>
    Private Function GetParameterPagesEditorWidth() As Integer
        Return Math.Max(34, GetScaledLength(34))
    End Function

    ''' <summary>
    ''' The header is 28 px scaled, but never under 32: 32 at 100%, 42 at 150%.
    ''' </summary>
    Private Function GetParameterPagesHeaderHeight() As Integer
        Return Math.Max(32, GetScaledLength(28))
    End Function

    ''' <summary>
    ''' Scales a length given at 96 DPI, rounding up and never returning less than the input. At
    ''' 125%, 437 becomes 546.25, which rounds up to 547.
    ''' </summary>
    Private Function GetScaledLength(value As Integer) As Integer
        Return Math.Max(value, CInt(Math.Ceiling(value * GetDpiScalingFactor())))
    End Function

    ''' <summary>
    ''' Returns 0 for a null panel or any visibility other than Visible, such as auto-hidden;
    ''' otherwise it returns the panel's width, floored at 0.
    ''' </summary>
    Private Shared Function GetDockedPanelVisibleWidth(panel As DevExpress.XtraBars.Docking.DockPanel) As Integer
        If panel Is Nothing Then
            Return 0
        End If

        If panel.Visibility <> DevExpress.XtraBars.Docking.DockVisibility.Visible Then
            Return 0
        End If

        Return Math.Max(0, panel.Width)
    End Function

    ''' <summary>
    ''' Clamps the position and then assigns it, without the suppress flag, so position-changed
    ''' handlers see this move.
    ''' </summary>
    Private Shared Sub SetSplitterPosition(splitContainer As DevExpress.XtraEditors.SplitContainerControl, desiredPosition As Integer, minimumPanel1Length As Integer, minimumPanel2Length As Integer, Optional horizontal As Boolean = True)
        If splitContainer Is Nothing OrElse splitContainer.IsDisposed Then
            Return
        End If

        Dim containerLength As Integer = If(horizontal, splitContainer.Width, splitContainer.Height)
        If containerLength <= 0 Then
            Return
        End If

        splitContainer.SplitterPosition = ClampSplitterPosition(containerLength, desiredPosition, minimumPanel1Length, minimumPanel2Length)
    End Sub

    ''' <summary>
    ''' Returns True only when both minimums fit and the current position lies outside
    ''' minimumPanel1..length-minimumPanel2. When they cannot both fit it returns False, because
    ''' clamping would only center the splitter.
    ''' </summary>
    Private Shared Function NeedsSplitterCorrection(splitContainer As DevExpress.XtraEditors.SplitContainerControl, minimumPanel1Length As Integer, minimumPanel2Length As Integer, Optional horizontal As Boolean = True) As Boolean
        If splitContainer Is Nothing OrElse splitContainer.IsDisposed Then
            Return False
        End If

        Dim containerLength As Integer = If(horizontal, splitContainer.Width, splitContainer.Height)
        If containerLength <= 0 Then
            Return False
        End If

        Dim minimumPanel1 As Integer = Math.Max(0, minimumPanel1Length)
        Dim minimumPanel2 As Integer = Math.Max(0, minimumPanel2Length)
        If containerLength <= minimumPanel1 + minimumPanel2 Then
            Return False
        End If

        Return splitContainer.SplitterPosition < minimumPanel1 OrElse splitContainer.SplitterPosition > containerLength - minimumPanel2
    End Function

    ''' <summary>
    ''' Negative minimums count as 0. When both minimums cannot fit, the splitter goes to half the
    ''' length, at least 1: length 600 with 360/280 gives 300. Otherwise the desired position is
    ''' bounded, so 900 in width 1000 with those minimums becomes 720.
    ''' </summary>
    Private Shared Function ClampSplitterPosition(containerLength As Integer, desiredPosition As Integer, minimumPanel1Length As Integer, minimumPanel2Length As Integer) As Integer
        If containerLength <= 0 Then
            Return 0
        End If

        Dim minimumPanel1 As Integer = Math.Max(0, minimumPanel1Length)
        Dim minimumPanel2 As Integer = Math.Max(0, minimumPanel2Length)
        If containerLength <= minimumPanel1 + minimumPanel2 Then
            Return Math.Max(1, containerLength \ 2)
        End If

        Dim minPosition As Integer = minimumPanel1
        Dim maxPosition As Integer = containerLength - minimumPanel2
        Return Math.Max(minPosition, Math.Min(desiredPosition, maxPosition))
    End Function


    ''' <summary>
    ''' Sets the job page splitters from fixed fractions of the current sizes; any exception leaves
    ''' them where they are.
    ''' </summary>
    Private Sub SetASJobSplitter()
        Try
            Dim dpiScalingFactor As Single = GetDpiScalingFactor()

            Dim adjustedWidthScale As Object = (If(GlobalVars.widthscale, 1) * dpiScalingFactor)
            Dim adjustedHeightScale As Object = (If(GlobalVars.heightscale, 1) * dpiScalingFactor)

            ' The first panel gets 35% of PanelJob's width: 1000 px gives 350.
            SplitterASViewsExecutionsParameters.SplitPosition = (PanelJob.Width - (PanelJob.Width * 0.65))
            ' The split views get 60% of the width, and the job's properties, above the selected
            ' view's or execution's, get 70% of the height.
            SplitContainerASViewsExecutions.SplitterPosition = (SplitContainerASViewsExecutions.Width - (SplitContainerASViewsExecutions.Width * 0.4))
            SplitContainerJobViewExecutionProperties.SplitterPosition = (SplitContainerJobViewExecutionProperties.Height - (SplitContainerJobViewExecutionProperties.Height * 0.3))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Puts this settings splitter at 80% of the details page's width, so a 900 px page gives 720.
    ''' Errors are swallowed.
    ''' </summary>
    Private Sub SetBridgitSettingsSplitter()
        Try
            Dim dpiScalingFactor As Single = GetDpiScalingFactor()

            Dim adjustedWidthScale As Object = (If(GlobalVars.widthscale, 1) * dpiScalingFactor)
            Dim adjustedHeightScale As Object = (If(GlobalVars.heightscale, 1) * dpiScalingFactor)

            SplitContainerControlBridgitSettings.SplitterPosition = (NavPageBridgitDetails.Width * 0.8)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The factor is cached after the first computation; 0 means none has been computed yet. 96 DPI
    ''' gives 1.0, and 144 DPI gives 1.5.
    ''' </summary>
    Private Function GetDpiScalingFactor() As Single
        If cachedDpiScalingFactor > 0 Then
            Return cachedDpiScalingFactor
        End If

        Try
            ' If Net48.DeviceDpi throws or reports nothing positive, the form's Graphics DpiX is
            ' used instead.
            If Net48.DeviceDpi(Me) > 0 Then
                cachedDpiScalingFactor = Net48.DeviceDpi(Me) / 96.0F
                Return cachedDpiScalingFactor
            End If
        Catch ex As Exception
        End Try

        Using screenGraphics As Graphics = CreateGraphics()
            cachedDpiScalingFactor = screenGraphics.DpiX / 96.0F
        End Using

        Return cachedDpiScalingFactor
    End Function

    ''' <summary>
    ''' Only the Delete button acts. The node is removed inside BeginUpdate and EndUpdate so the
    ''' tree redraws once, and the query runs again only while a row or column group remains.
    ''' </summary>
    Private Sub BtnRemoveColumnGroup_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnRemoveColumnGroup.ButtonClick
        Try
            Dim senderEdit As ButtonEdit = CType(sender, ButtonEdit)

            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Delete

                    With TLColumnGroups
                        .BeginUpdate()
                        TLColumnGroups.Nodes.Remove(TLColumnGroups.FocusedNode)
                        .EndUpdate()
                    End With

                    GlobalVars.ChangesMade()

                    TLColumnGroups.ExpandAll()

                    If RunMDXQueryOnRemove() Then
                        VDMInitiateSearch()
                    End If

            End Select


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the column group removal for the row group tree.
    ''' </summary>
    Private Sub BtnRemoveRowGroup_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnRemoveRowGroup.ButtonClick
        Try
            Dim senderEdit As ButtonEdit = CType(sender, ButtonEdit)

            Select Case e.Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Delete

                    With TLRowGroups
                        .BeginUpdate()
                        TLRowGroups.Nodes.Remove(TLRowGroups.FocusedNode)
                        .EndUpdate()
                    End With

                    GlobalVars.ChangesMade()

                    TLRowGroups.ExpandAll()

                    If RunMDXQueryOnRemove() Then
                        VDMInitiateSearch()
                    End If

            End Select

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets no drop effect, so nothing can be dropped onto the MDX field tree.
    ''' </summary>
    Private Sub TLMDXFields_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TLMDXFields.DragOver
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' An index of -1 shows no drag image for the nodes.
    ''' </summary>
    Private Sub TLMDXFields_CalcNodeDragImageIndex(sender As Object, e As DevExpress.XtraTreeList.CalcNodeDragImageIndexEventArgs) Handles TLMDXFields.CalcNodeDragImageIndex
        e.ImageIndex = -1
    End Sub

    ''' <summary>
    ''' Removes the measure from the current view's list and its node from the tree, then marks the
    ''' view changed and reruns the query if groups remain.
    ''' </summary>
    Private Sub BtnRemoveMeasure_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnRemoveMeasure.ButtonClick
        Try
            Dim senderEdit As ButtonEdit = CType(sender, ButtonEdit)

            Dim Button As DevExpress.XtraEditors.Controls.EditorButton = e.Button

            Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView

            Select Case Button.Kind
                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Delete
                    For i = 0 To CurrentView.Measures.Count - 1
                        ' Option Compare Text makes this name match case-insensitive. Only the
                        ' first match is removed, and if nothing matches, the tree node is still
                        ' removed.
                        If CurrentView.Measures(i).Name = TLMeasures.FocusedNode.GetValue(0) Then
                            CurrentView.Measures.RemoveAt(i)
                            Exit For
                        End If
                    Next

                    With TLMeasures
                        .BeginUpdate()
                        TLMeasures.Nodes.Remove(TLMeasures.FocusedNode)
                        .EndUpdate()
                    End With

                    GlobalVars.ChangesMade()

                    TLMeasures.ExpandAll()

                    If RunMDXQueryOnRemove() Then
                        VDMInitiateSearch()
                    End If

            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets drill-down and turns off grid layout restore before any rerun. Measures alone do not
    ''' count: with no row or column groups, the pivot preview is emptied and False tells the caller
    ''' to skip the search.
    ''' </summary>
    Private Function RunMDXQueryOnRemove() As Boolean
        ResetDrillDown()
        GlobalVars.RestoreGridLayout = False

        If TLColumnGroups.Nodes.Count > 0 Then
            Return True
        ElseIf TLRowGroups.Nodes.Count > 0 Then
            Return True
        Else
            PivotCubePreview.DataSource = Nothing
            PivotCubePreview.Fields.Clear()
            Return False
        End If
    End Function

    Private Sub TLMDXFields_MouseUp(sender As Object, e As MouseEventArgs) Handles TLMDXFields.MouseUp

        ' Only the right button opens the MDX cube menu; other buttons are left to the tree.
        If e.Button = MouseButtons.Right Then

            Dim tree As TreeList = CType(sender, TreeList)

            ' Convert mouse position to screen coordinates

            Dim screenPoint As Point = tree.PointToScreen(e.Location)

            ' Show the popup menu at the screen location

            PMMDXCube.ShowPopup(screenPoint, tree)

        End If

    End Sub

#Disable Warning BC42105

    ''' <summary>
    ''' Expands every node in the MDX field tree; errors are ignored.
    ''' </summary>
    Private Sub BtnExpandAllMDX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExpandAllMDX.ItemClick
        Try
            TLMDXFields.ExpandAll()
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Clears the data source, fields, groups and filter before rebinding, so nothing from the
    ''' previous binding survives. RetrieveFields then builds fields from the report grid's data,
    ''' and row, column and data groups are added in that order.
    ''' </summary>
    Private Sub BtnSendToPivotTab_Click(sender As Object, e As EventArgs) Handles BtnSendToPivotTab.Click
        Try

            pvtDetails.DataSource = Nothing
            pvtDetails.Fields.Clear()
            pvtDetails.Groups.Clear()

            pvtDetails.ActiveFilter.Clear()

            pvtDetails.DataSource = dvgReportResults.DataSource
            pvtDetails.RetrieveFields()
            GetRowGroupForPivot(pvtDetails)
            GetColumnGroupForPivot(pvtDetails)
            pvtDetails.Groups.Add(GetDataGroupForPivot(pvtDetails))

            Try
                ' The navigation caption gets an asterisk when the pivot has more than one row of
                ' cells. Errors reading the cells only skip the caption update.
                If pvtDetails.Cells.RowCount > 1 Then
                    nbiPivot.Caption = "Pivot *"
                Else
                    nbiPivot.Caption = "Pivot"
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Collapses every node in the MDX field tree; errors are ignored.
    ''' </summary>
    Private Sub BtnCollapseAllMDX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCollapseAllMDX.ItemClick
        Try
            TLMDXFields.CollapseAll()
        Catch ex As Exception
        End Try
    End Sub
#Enable Warning BC42105

    ''' <summary>
    ''' Records the press position and the node under the cursor, keeping the previous node, and
    ''' focuses that node so menu actions apply to what was clicked. On an exception, the clicked
    ''' node is cleared.
    ''' </summary>
    Private Sub TLMDXFields_MouseDown(sender As Object, e As MouseEventArgs) Handles TLMDXFields.MouseDown
        Try
            MouseDownPos = e.Location
            Dim hit As TreeListHitInfo = TLMDXFields.CalcHitInfo(New Point(e.X, e.Y))
            If hit IsNot Nothing Then
                PreviousNodeClicked = NodeClicked
                NodeClicked = hit.Node
                TLMDXFields.SetFocusedNode(hit.Node)
            End If
        Catch ex As Exception
            PreviousNodeClicked = NodeClicked
            NodeClicked = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Acts on the node recorded by TLMDXFields_MouseDown, not on whatever is focused when the menu
    ''' item is clicked.
    ''' </summary>
    Private Sub BtnCollapseMDX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            If NodeClicked IsNot Nothing Then
                NodeClicked.Collapse(False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Expands the recorded node together with all its descendants.
    ''' </summary>
    Private Sub BtnExpandMDX_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            If NodeClicked IsNot Nothing Then
                NodeClicked.ExpandAll()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any click marks the view changed, even if the selection stays the same; the handlers below
    ''' do the same.
    ''' </summary>
    Private Sub cmbOperators_Click(sender As Object, e As EventArgs) Handles cmbOperators.Click

        GlobalVars.ChangesMade()

    End Sub

    Private Sub cmbFilterFields_Click(sender As Object, e As EventArgs) Handles cmbFilterFields.Click


        GlobalVars.ChangesMade()

    End Sub

    Private Sub ChkMDSOnly_Click(sender As Object, e As EventArgs) Handles ChkMDSOnly.Click

        GlobalVars.ChangesMade()

    End Sub

    Private Sub HyperlinkLabelControl1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub chkFilterEnabled_Click(sender As Object, e As EventArgs) Handles chkFilterEnabled.Click

        GlobalVars.ChangesMade()

    End Sub

    ''' <summary>
    ''' Stores the hit info for the pivot menu's items to read. MousePosition is already in screen
    ''' coordinates, so the menu opens at the cursor.
    ''' </summary>
    Private Sub pvtDetails_MouseDown(sender As Object, e As MouseEventArgs) Handles pvtDetails.MouseDown
        Try
            If e.Button = MouseButtons.Right Then
                PivotHitInfo = pvtDetails.CalcHitInfo(New Point(e.X, e.Y))
                PivotMenuStrip.ShowPopup(MousePosition)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Follows the first child Level times and returns column 1's text: Level 2 reads
    ''' Node.Nodes(0).Nodes(0).GetValue(1). Each level needs a first child and a value in column 1,
    ''' or the call throws.
    ''' </summary>
    Private Function ReturnColGroupValue(ByVal Level As Integer, Node As TreeListNode) As String

        Dim GroupValue As String = ""

        If Level = 0 Then
            GroupValue = Node.GetValue(1).ToString
        Else
            GroupValue = ReturnColGroupValue(Level - 1, Node.Nodes(0))
        End If

        Return GroupValue

    End Function
End Class
