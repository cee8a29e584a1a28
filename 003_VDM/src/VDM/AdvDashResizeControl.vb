' Lets the user drag the one control given to the constructor with the left mouse button, or
' resize it from its edges. MouseMove does two jobs. With the button up, it hit-tests the pointer
' against edge bands to pick a resize mode and cursor. With the button down, it applies that mode,
' or moves the control by the screen-space change since lastLocation. MouseDown starts a drag and
' MouseUp ends it, pulling any negative Left or Top back to 0. During a drag, a DialGauge gets
' equal width and height, and the linking or VoVs panel of VDMMain is redrawn.
Imports System.Windows.Forms

Namespace VDM
Public Class AdvDashResizeControl
    Private Enum ResizeControl
        None
        Right
        Left
        Top
        Bottom
        TopBoth
        Both
    End Enum

    Private WithEvents mControl As Control
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' The hit test runs only while the button is up, so the mode picked while hovering stays fixed
    ''' for the whole drag.
    ''' </summary>
    Private controlResize As ResizeControl = ResizeControl.None
    ''' <summary>
    ''' Sets the edge bands: with 1, left is X &lt;= 3, right is X &gt; Width - 4, top is Y &lt;= 3,
    ''' and bottom is Y &gt; Height - 7.
    ''' </summary>
    Private dotMargin As Integer = 1
    Private isSelected As Boolean = False
    ''' <summary>
    ''' This is kept in screen coordinates because client coordinates shift as the control moves
    ''' under the pointer, which would make the move delta wrong.
    ''' </summary>
    Private lastLocation As Point

    ' Undo buffer
    Private undoTop As ArrayList = New ArrayList
    Private undoLeft As ArrayList = New ArrayList
    Private undoState As ArrayList = New ArrayList
    Private undoLevel As Integer

    Public Sub New(ByVal Control As Control)
        mControl = Control
    End Sub

    ' All my mouse events
    Private Sub control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseDown
        Dim parentControl As Control = CType(sender, Control)
        undoState = New ArrayList
        parentControl.BringToFront()
        If e.Button = Windows.Forms.MouseButtons.Left Then
            isMouseDown = True
            ' This is the starting point for the first move delta. Only the left button starts a
            ' drag.
            lastLocation = parentControl.PointToScreen(New Point(e.X, e.Y))
        End If
    End Sub

    Private Sub control_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseUp
        Dim parentControl As Control = CType(sender, Control)
        isMouseDown = False
        ' This clamps only the top-left to the parent's origin; the right and bottom edges are not
        ' limited.
        If parentControl.Left < 0 Then parentControl.Left = 0
        If parentControl.Top < 0 Then parentControl.Top = 0
    End Sub

    Private Sub control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseMove
        Dim parentControl As Control = CType(sender, Control)
        Dim w As Integer = parentControl.Width

        If isMouseDown Then
            parentControl.SuspendLayout()
            If TypeOf (parentControl) Is DialGauge Then
                Select Case controlResize
                    Case ResizeControl.Left
                        ' e.X is relative to the control, so dragging the left edge by e.X shifts
                        ' Left by that amount and changes width and height by the same amount,
                        ' which keeps the gauge square. For example, Left 100 and 80x80 with e.X =
                        ' -10 gives Left 90 and 90x90.
                        parentControl.SetBounds(parentControl.Left + e.X, parentControl.Top, parentControl.Width - e.X, parentControl.Height - e.X)
                    Case ResizeControl.Right
                        ' Width - (Width - e.X) is just e.X, so the new size follows the pointer's
                        ' X. Height uses X as well, so e.X = 120 gives 120x120.
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width - (parentControl.Width - e.X), parentControl.Height - (parentControl.Height - e.X))
                    Case ResizeControl.Top
                        parentControl.SetBounds(parentControl.Left, parentControl.Top + e.Y, parentControl.Width - e.Y, parentControl.Height - e.Y)
                    Case ResizeControl.Bottom
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width - (parentControl.Width - e.Y), parentControl.Height - (parentControl.Height - e.Y))
                    Case ResizeControl.Both
                        ' For a gauge, the corner drag follows only X, so it stays square.
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width - (parentControl.Width - e.X), parentControl.Height - (parentControl.Height - e.X))
                    Case Else
                        ' Move mode: this shifts the control by how far the pointer moved on
                        ' screen, then re-bases lastLocation for the next event.
                        Dim newLocation As Point = parentControl.PointToScreen(New Point(e.X, e.Y))
                        parentControl.Left += newLocation.X - lastLocation.X
                        parentControl.Top += newLocation.Y - lastLocation.Y
                        lastLocation = newLocation

                End Select
            Else
                Select Case controlResize
                    Case ResizeControl.Both
                        ' For other controls, the corner drag sets the width to e.X and the height
                        ' to e.Y separately.
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width - (parentControl.Width - e.X), parentControl.Height - (parentControl.Height - e.Y))
                    Case ResizeControl.Left
                        parentControl.SetBounds(parentControl.Left + e.X, parentControl.Top, parentControl.Width - e.X, parentControl.Height)
                    Case ResizeControl.Right
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width - (parentControl.Width - e.X), parentControl.Height)
                    Case ResizeControl.Top
                        parentControl.SetBounds(parentControl.Left, parentControl.Top + e.Y, parentControl.Width, parentControl.Height - e.Y)
                    Case ResizeControl.Bottom
                        parentControl.SetBounds(parentControl.Left, parentControl.Top, parentControl.Width, parentControl.Height - (parentControl.Height - e.Y))
                    Case Else
                        Dim newLocation As Point = parentControl.PointToScreen(New Point(e.X, e.Y))
                        parentControl.Left += newLocation.X - lastLocation.X
                        parentControl.Top += newLocation.Y - lastLocation.Y
                        lastLocation = newLocation

                End Select
            End If


            If TypeOf (parentControl.Tag) Is Panel Then
            Else
                parentControl.ResumeLayout()
            End If

            ' isSelected is set by MouseEnter, so the first drag step after entering forces one
            ' full repaint.
            If isSelected Then
                parentControl.Refresh()
                isSelected = False
            End If
            ' This redraws whichever VDMMain page is showing, so what is drawn on that panel
            ' catches up with the control's new bounds.
            If VDMMain.NavigationFrameMain.SelectedPage Is VDMMain.NavPageLinking Then
                VDMMain.PanelLinking.Invalidate()
            Else
                VDMMain.PanelVoVs.Invalidate()
            End If
            parentControl.ResumeLayout()
        Else
            ' The checks return on the first match, so the 6-pixel bottom-right corner takes
            ' priority over the edge bands, and left wins over right on very narrow controls.
            If ((e.X >= (w - 6)) And (e.Y >= (parentControl.Height - 6))) Then

                parentControl.Cursor = Cursors.SizeNWSE
                controlResize = ResizeControl.Both
                Return

            End If


            If e.X <= dotMargin + 2 Then

                parentControl.Cursor = Cursors.VSplit
                controlResize = ResizeControl.Left
                Return

            End If

            If e.X > (parentControl.Width - (dotMargin + 3)) Then
                parentControl.Cursor = Cursors.VSplit
                controlResize = ResizeControl.Right
                Return
            End If

            If e.Y <= dotMargin + 2 Then

                parentControl.Cursor = Cursors.HSplit
                controlResize = ResizeControl.Top
                Return

            End If

            If e.Y > (parentControl.Height - (dotMargin + 6)) Then
                parentControl.Cursor = Cursors.HSplit
                controlResize = ResizeControl.Bottom
                Return
            End If

            'Reset
            parentControl.Cursor = Cursors.Hand
            ' When the pointer is over no band, the mode falls back to None, so a drag moves the
            ' control instead of resizing it.
            controlResize = ResizeControl.None
        End If
    End Sub

    Private Sub control_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseEnter
        Dim parentControl As Control = CType(sender, Control)
        If TypeOf (parentControl.Tag) Is Panel Then
        Else

            isSelected = True
            parentControl.ResumeLayout()
        End If
    End Sub

    Private Sub control_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseLeave
        Dim parentControl As Control = CType(sender, Control)
        ' Clearing the mode here stops a stale edge mode from being used the next time the pointer
        ' comes back in.
        controlResize = ResizeControl.None

        parentControl.Refresh()
    End Sub

End Class

End Namespace
