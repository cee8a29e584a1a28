''' <summary>
''' Lets a user drag and resize one wrapped WinForms control with the left mouse button. While the
''' button is up, MouseMove finds the edge under the cursor and sets the cursor shape. MouseDown
''' starts a drag and stores the screen origin. Later MouseMove calls either resize the control from
''' that edge or move it by the cursor's screen delta. MouseUp ends the drag and clamps the
''' position, and each drag step redraws a linking surface on VDMMain.
''' </summary>
Public Class AdvDashResizeControl

    ''' <summary>
    ''' Setting this field in the constructor connects the Handles clauses below to the control.
    ''' </summary>
    Private WithEvents mControl As Control

#Region " Variable Declarations "
    Private mMouseDown As Boolean = False
    ''' <summary>
    ''' Set only while the button is up, so a drag keeps the edge chosen before it began; None means
    ''' move instead of resize.
    ''' </summary>
    Private mEdge As EdgeEnum = EdgeEnum.None
    ''' <summary>
    ''' Border thickness for hit tests: with 1, the left zone is e.X up to 3 and the right zone is
    ''' e.X above Width minus 4.
    ''' </summary>
    Private mWidth As Integer = 1
    Private mOutlineDrawn As Boolean = False

    Private mOrigin As Point
    Private StartDiff As New ArrayList
    Private EndDiff As New ArrayList
    Private StartEnd As New ArrayList
    Private LinePos As Integer

    Private Enum EdgeEnum
        None
        Right
        Left
        Top
        Bottom
        TopLeft
        BotRightCorner
    End Enum
#End Region

    Public Sub New(ByVal Control As Control)
        mControl = Control
    End Sub

#Region " Procedural Code "

    Private Sub mControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseDown
        Dim ctrl As Control

        ctrl = CType(sender, Control)
        StartEnd = New ArrayList

        ctrl.BringToFront()
        If e.Button = MouseButtons.Left Then
            mMouseDown = True
            ' Stored in screen coordinates because the control moves during the drag, so its
            ' client coordinates shift under the cursor.
            mOrigin = ctrl.PointToScreen(New Point(e.X, e.Y))
        End If
    End Sub

    Private Sub mControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseUp
        Dim ctrl As Control

        ctrl = CType(sender, Control)
        mMouseDown = False
        ' Only the top-left is clamped to zero.
        If ctrl.Left < 0 Then
            ctrl.Left = 0
        End If
        If ctrl.Top < 0 Then
            ctrl.Top = 0
        End If
    End Sub

    Private Sub mControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseMove
        ' declare variables to be used in the routine 
        Dim ctrl As Control
        Dim clickPoint As Point

        ' cast the sender object as a control that can be manipulated 
        ctrl = CType(sender, Control)

        ' handles moving the control if the cursor is being used to move it 
        If mMouseDown = True Then
            ctrl.SuspendLayout()
            ' A DialGauge is kept square: each resize case applies one mouse coordinate to both
            ' width and height.
            If TypeOf ctrl Is DialGauge Then
                Select Case mEdge
                    'shapes
                    Case EdgeEnum.Left
                        ' e.X is relative to the control, so a negative value grows it leftward;
                        ' Left 100, Width 200 and e.X of -10 give Left 90, Width 210.
                        ctrl.SetBounds(ctrl.Left + e.X, ctrl.Top, ctrl.Width - e.X, ctrl.Height - e.X)
                    Case EdgeEnum.Right
                        ' Width minus (Width minus e.X) reduces to e.X, so the new side equals the
                        ' cursor's distance from the left edge.
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width - (ctrl.Width - e.X), ctrl.Height - (ctrl.Height - e.X))
                    Case EdgeEnum.Top
                        ctrl.SetBounds(ctrl.Left, ctrl.Top + e.Y, ctrl.Width - e.Y, ctrl.Height - e.Y)
                    Case EdgeEnum.Bottom
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width - (ctrl.Width - e.Y), ctrl.Height - (ctrl.Height - e.Y))
                    Case EdgeEnum.BotRightCorner
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width - (ctrl.Width - e.X), ctrl.Height - (ctrl.Height - e.X))

                    Case Else
                        clickPoint = ctrl.PointToScreen(New Point(e.X, e.Y))
                        ctrl.Left += clickPoint.X - mOrigin.X
                        ctrl.Top += clickPoint.Y - mOrigin.Y
                        ' Resetting the origin makes the next move apply only the new delta;
                        ' origin (500,300) and cursor (505,298) shift the control by +5 and -2.
                        mOrigin = clickPoint
                End Select
            Else
                Select Case mEdge
                    Case EdgeEnum.BotRightCorner
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width - (ctrl.Width - e.X), ctrl.Height - (ctrl.Height - e.Y))
                    Case EdgeEnum.Left
                        ctrl.SetBounds(ctrl.Left + e.X, ctrl.Top, ctrl.Width - e.X, ctrl.Height)
                    Case EdgeEnum.Right
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width - (ctrl.Width - e.X), ctrl.Height)

                    Case EdgeEnum.Top
                        ctrl.SetBounds(ctrl.Left, ctrl.Top + e.Y, ctrl.Width, ctrl.Height - e.Y)
                    Case EdgeEnum.Bottom
                        ctrl.SetBounds(ctrl.Left, ctrl.Top, ctrl.Width, ctrl.Height - (ctrl.Height - e.Y))
                    Case Else
                        clickPoint = ctrl.PointToScreen(New Point(e.X, e.Y))
                        ctrl.Left += clickPoint.X - mOrigin.X
                        ctrl.Top += clickPoint.Y - mOrigin.Y
                        mOrigin = clickPoint
                End Select
            End If
            If Not TypeOf ctrl.Tag Is Panel Then ctrl.ResumeLayout()

            ' Refreshes once, on the first drag step after MouseEnter set the flag.
            If mOutlineDrawn = True Then
                ctrl.Refresh()
                mOutlineDrawn = False
            End If

            ' Table locations are recalculated before repainting only on the linking page;
            ' otherwise only the VoV linking surface is repainted.
            If VDMMain.NavigationFrameMain.SelectedPage Is VDMMain.NavPageLinking Then
                VDMMain.UpdateTableLocations(False, False)
                VDMMain.RepaintLinkingSurface(True)

            Else
                VDMMain.RepaintVoVLinkingSurface(True)
            End If

            ctrl.ResumeLayout()

        Else ' If not moving control, then display resize cursor
            Select Case True
                ' Cases are tested in order, so the 6-pixel bottom-right corner wins over the
                ' right and bottom strips it overlaps.
                Case e.X >= ctrl.Width - 6 And e.Y >= ctrl.Height - 6
                    ctrl.Cursor = Cursors.SizeNWSE
                    mEdge = EdgeEnum.BotRightCorner
                Case e.X <= mWidth + 2
                    ctrl.Cursor = Cursors.VSplit
                    mEdge = EdgeEnum.Left
                Case e.X > ctrl.Width - (mWidth + 3)
                    ctrl.Cursor = Cursors.VSplit
                    mEdge = EdgeEnum.Right
                Case e.Y <= mWidth + 2
                    ctrl.Cursor = Cursors.HSplit
                    mEdge = EdgeEnum.Top
                ' With mWidth 1 the bottom strip starts at Height minus 7, wider than the top
                ' strip.
                Case e.Y > ctrl.Height - (mWidth + 6)
                    ctrl.Cursor = Cursors.HSplit
                    mEdge = EdgeEnum.Bottom
                Case Else
                    ctrl.Cursor = Cursors.Hand
                    mEdge = EdgeEnum.None
            End Select
        End If

    End Sub

    Private Sub mControl_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseEnter
        Dim ctrl As Control

        ctrl = CType(sender, Control)

        ' Controls whose Tag is a Panel never set the outline flag.
        If Not TypeOf ctrl.Tag Is Panel Then
            mOutlineDrawn = True
            ctrl.ResumeLayout()
        End If
    End Sub

    Private Sub mControl_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseLeave
        Dim ctrl As Control
        ctrl = CType(sender, Control)
        ' Clearing the edge means a drag starting right after re-entry moves the control until a
        ' hover picks an edge again.
        mEdge = EdgeEnum.None
        ctrl.Refresh()
    End Sub
#End Region

End Class
