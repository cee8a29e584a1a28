''' <summary>
''' Lets the user move and resize the control passed to the constructor with the mouse. While the
''' button is up, MouseMove hit-tests the pointer against the edges, sets the cursor and stores the
''' edge in mEdge. MouseDown records a screen-space origin. MouseMove with the button down then
''' resizes from that edge or, with no edge, moves the control by the screen delta. MouseUp clamps
''' the position to non-negative coordinates, and every drag step repaints one of VDMMain's linking
''' surfaces.
''' </summary>
Public Class AdvDashResizeControl

#Region "Class Constants and Variables"
	''' <summary>
	''' WithEvents plus the Handles clauses wire every handler below to whichever control the
	''' constructor stores.
	''' </summary>
	Private WithEvents mControl As Control
#End Region

#Region "Class Enum"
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

	Private mMouseDown As Boolean = False
	Private mEdge As EdgeEnum = EdgeEnum.None
	''' <summary>
	''' Edge band thickness for the hit test: with 1, the left band is e.X &lt;= 3.
	''' </summary>
	Private mWidth As Integer = 1
	Private mOutlineDrawn As Boolean = False
	Private mOrigin As Point

	Private StartDiff As New ArrayList()
	Private EndDiff As New ArrayList()
	Private StartEnd As New ArrayList()
	Private LinePos As Integer

	Public Sub New(ByVal Control As Control)
		mControl = Control
	End Sub


	Private Sub mControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseDown
		Dim C As Control = CType(sender, Control)
		StartEnd = New ArrayList
		C.BringToFront()
		If e.Button = Windows.Forms.MouseButtons.Left Then
			mMouseDown = True
			' Screen coordinates keep the move delta valid after the control has moved under the
			' cursor.
			mOrigin = C.PointToScreen(New Point(e.X, e.Y))
		End If
	End Sub

	Private Sub mControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseUp
		Dim C As Control = CType(sender, Control)
		mMouseDown = False

		If C.Left < 0 Then C.Left = 0
		If C.Top < 0 Then C.Top = 0

	End Sub

	Private Sub mControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mControl.MouseMove
		Dim C As Control = CType(sender, Control)
		Dim Panelwidth As Integer = C.Width

		' mEdge was fixed by the last hover move, and the Exit Sub below skips the hit test, so
		' the edge stays the same for the whole drag.
		If mMouseDown Then
			C.SuspendLayout()
			' Right, bottom and corner drags set both sides of a gauge to the cursor offset,
			' making it square; left and top drags change both sides by the same amount. Dragging
			' the right edge of a 200x200 gauge to e.X = 210 gives 210x210.
			If TypeOf C Is DialGauge Then
				Select Case mEdge
					Case EdgeEnum.Left
						C.SetBounds(C.Left + e.X, C.Top, C.Width - e.X, C.Height - e.X)
					Case EdgeEnum.Right
						C.SetBounds(C.Left, C.Top, C.Width - (C.Width - e.X), C.Height - (C.Height - e.X))
					Case EdgeEnum.Top
						C.SetBounds(C.Left, C.Top + e.Y, C.Width - e.Y, C.Height - e.Y)
					Case EdgeEnum.Bottom
						C.SetBounds(C.Left, C.Top, C.Width - (C.Width - e.Y), C.Height - (C.Height - e.Y))
					Case EdgeEnum.BotRightCorner
						C.SetBounds(C.Left, C.Top, C.Width - (C.Width - e.X), C.Height - (C.Height - e.X))
					Case Else
						Dim p0 As Point = C.PointToScreen(New Point(e.X, e.Y))
						C.Left += (p0.X - mOrigin.X)
						C.Top += (p0.Y - mOrigin.Y)
						mOrigin = p0
				End Select
			Else
				Select Case mEdge
					Case EdgeEnum.BotRightCorner

						C.SetBounds(C.Left, C.Top, C.Width - (C.Width - e.X), C.Height - (C.Height - e.Y))
					Case EdgeEnum.Left
						C.SetBounds(C.Left + e.X, C.Top, C.Width - e.X, C.Height)
					Case EdgeEnum.Right
						' Width - (Width - e.X) is just e.X, so the new width is the cursor's
						' offset from the left side.
						C.SetBounds(C.Left, C.Top, C.Width - (C.Width - e.X), C.Height)
					Case EdgeEnum.Top
						C.SetBounds(C.Left, C.Top + e.Y, C.Width, C.Height - e.Y)
					Case EdgeEnum.Bottom
						C.SetBounds(C.Left, C.Top, C.Width, C.Height - (C.Height - e.Y))
					Case Else
						Dim p0 As Point = C.PointToScreen(New Point(e.X, e.Y))
						C.Left += (p0.X - mOrigin.X)
						C.Top += (p0.Y - mOrigin.Y)
						mOrigin = p0
				End Select
			End If
			If Not TypeOf C.Tag Is Panel Then
				C.ResumeLayout()
			End If

			If mOutlineDrawn Then
				C.Refresh()
				mOutlineDrawn = False
			End If

			If VDMMain.NavigationFrameMain.SelectedPage Is VDMMain.NavPageLinking Then
				VDMMain.UpdateTableLocations(False, False)
				VDMMain.RepaintLinkingSurface(True)
			Else
				VDMMain.RepaintVoVLinkingSurface(True)
			End If

			C.ResumeLayout()
			Exit Sub
		End If

		' Cases are tried in order, so the 6-pixel corner square wins over the right and bottom
		' bands. For a 100x50 control the corner is e.X >= 94 with e.Y >= 44, the right band is
		' e.X > 96 and the bottom band is e.Y > 43.
		Select Case True
			Case e.X >= C.Width - 6 And e.Y >= C.Height - 6
				C.Cursor = Cursors.SizeNWSE
				mEdge = EdgeEnum.BotRightCorner
			Case e.X <= mWidth + 2
				C.Cursor = Cursors.VSplit
				mEdge = EdgeEnum.Left
			Case e.X > C.Width - (mWidth + 3)
				C.Cursor = Cursors.VSplit
				mEdge = EdgeEnum.Right
			Case e.Y <= mWidth + 2
				C.Cursor = Cursors.HSplit
				mEdge = EdgeEnum.Top
			Case e.Y > C.Height - (mWidth + 6)
				C.Cursor = Cursors.HSplit
				mEdge = EdgeEnum.Bottom
			Case Else
				C.Cursor = Cursors.Hand
				mEdge = EdgeEnum.None
		End Select
	End Sub

	Private Sub mControl_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseEnter
		Dim Control = CType(sender, Control)

		If Not TypeOf Control.Tag Is Panel Then
			' Makes the next drag step Refresh the control once and then clear the flag.
			mOutlineDrawn = True
			Control.ResumeLayout()
		End If
	End Sub

	Private Sub mControl_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles mControl.MouseLeave
		Dim C As Control = CType(sender, Control)
		mEdge = EdgeEnum.None
		C.Refresh()
	End Sub

End Class
