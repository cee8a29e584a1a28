' Manages the panel where links between table field controls are drawn as arrows. The panel's
' Paint handler rebuilds each link's GraphicsPath into Links.Path, and the click handlers test the
' mouse position against those stored paths, so a link can only be hit after it has been painted
' once. CurrentVoVLink is set by the clicks and read by Paint to highlight the selected link.
' CellValueChanging fills UpdateView, CurrentView and CurrentViewControl, and CellValueChanged
' later uses them to rebuild the view. Option Compare Text makes the string comparisons here, such
' as link types and view names, ignore case.
Option Compare Text
Imports System.Diagnostics.CodeAnalysis
Imports DevExpress.Utils.Drawing.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting.Export
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraVerticalGrid
Imports Oracle.ManagedDataAccess.Client
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.IO
Imports DevExpress.XtraWizard
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Web
Imports Common
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set True by CellValueChanging when a view's type changes to one of three item-list values;
    ''' CellValueChanged reads it, rebuilds the view and resets it to False.
    ''' </summary>
    Private UpdateView As Boolean
    ''' <summary>
    ''' The project job whose view settings were changed in the grid; CellValueChanged passes it to
    ''' CreateVoVView.
    ''' </summary>
    Private CurrentView As ViewInfo
    ''' <summary>
    ''' CurrentViewControl is the panel child named after CurrentView. The two field controls are
    ''' reassigned for every link during Paint and only hold the last link's ends.
    ''' </summary>
    Private CurrentViewControl, SourceFieldControl, DestinationFieldControl As Control
    ''' <summary>
    ''' Set by a right-click together with CurrentTable before the delete menu opens, so the menu's
    ''' handler knows which link and owning table were hit.
    ''' </summary>
    Private PreviousVoVLink As VDMTableLink
    ''' <summary>
    ''' Copied from the selected link's Type on a left-click.
    ''' </summary>
    Private CurrentLinkType As String
    Private CurrentTable As VDMTable
    ''' <summary>
    ''' The selected link; Paint draws the link whose path is this link's path in blue at width 6
    ''' instead of its type colour.
    ''' </summary>
    Private CurrentVoVLink As VDMTableLink
    ''' <summary>
    ''' A left-click selects the first link whose drawn path is under the cursor, or clears the
    ''' selection. A right-click opens a one-item delete menu for the link that was hit.
    ''' </summary>
    Private Sub PanelVoVs_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelVoVs.MouseClick
        Try
            ' The 5-pixel pen widens the hit test, so a click within about half the pen width of a
            ' line counts as a hit.
            Using CheckPen As New Pen(Brushes.Black, 5)
            Dim i As Integer = 0
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Left
                    Dim Found As Boolean = False
                    For T As Integer = 0 To Globals.Project.VDMSourceTables.Count - 1
                        For Each VoVLink As VDMTableLink In Globals.Project.VDMSourceTables(T).Links
                            ' PointToClient turns screen coordinates into panel coordinates, which
                            ' is the space Paint builds the paths in from the panel children's
                            ' locations.
                            If VoVLink.Path.IsOutlineVisible(Me.PanelVoVs.PointToClient(MousePosition), CheckPen) Then
                                CurrentVoVLink = VoVLink
                                CurrentLinkType = CurrentVoVLink.Type
                                PanelVoVs.Invalidate()
                                Found = True
                                Exit For
                            End If
                            ' Every link that misses clears the selection before the next test, so
                            ' if nothing is hit CurrentVoVLink ends as Nothing. A hit leaves the
                            ' loop before reaching this line.
                            CurrentVoVLink = Nothing
                            PanelVoVs.Invalidate()
                        Next
                        ' Exit For above only leaves the links loop; Found is needed to stop the
                        ' table loop too.
                        If Found Then Exit For
                    Next
                Case Windows.Forms.MouseButtons.Right
                    For T As Integer = 0 To Globals.Project.VDMSourceTables.Count - 1
                        For Each VoVLink As VDMTableLink In Globals.Project.VDMSourceTables(T).Links
                            If VoVLink.Path.IsOutlineVisible(Me.PanelVoVs.PointToClient(MousePosition), CheckPen) Then
                                ' The menu position comes from the form's PointToClient, not the
                                ' panel's, because the menu is shown relative to Me.
                                Dim cms = New ContextMenuStrip
                                CurrentTable = Globals.Project.VDMSourceTables(T)
                                PreviousVoVLink = VoVLink
                                Dim cmsDeleteLink As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(381120), Nothing, AddressOf DeletePanelToolStripMenuItem1_Click)
                                Dim point As Point = PointToClient(MousePosition)
                                cms.Show(Me, point.X, point.Y)
                                ' This leaves only the current table's links; the remaining tables
                                ' are still tested.
                                Exit For
                            End If
                        Next
                    Next
            End Select
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A double-click on a link selects it and opens a menu of calculation, mapping and query
    ''' actions for it. There is no Exit, so each link under the cursor gets its own menu.
    ''' </summary>
    Private Sub PanelVoVs_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelVoVs.MouseDoubleClick
        Try
            Using CheckPen As New Pen(Brushes.Black, 5)
            Dim i As Integer = 0
            For T As Integer = 0 To Globals.Project.VDMSourceTables.Count - 1
                For Each VoVLink As VDMTableLink In Globals.Project.VDMSourceTables(T).Links
                    If VoVLink.Path.IsOutlineVisible(Me.PanelVoVs.PointToClient(MousePosition), CheckPen) Then
                        CurrentVoVLink = VoVLink
                        Dim cms = New ContextMenuStrip
                        Dim cmsCalculationsMenuItem As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(373704), Nothing, AddressOf CalculationsToolStripMenuItem_Click)
                        cms.Items.Add(New ToolStripSeparator)
                        Dim cmsMapExpressionMenuItem As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(373745), Nothing, AddressOf MapExpressionToolStripMenuItem_Click)
                        Dim cmsMapValuesMenuItem As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(19342), Nothing, AddressOf MapValuesToolStripMenuItem_Click)
                        Dim cmsSuggestedMapsMenuItem As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(19362), Nothing, AddressOf SuggestedMapsToolStripMenuItem_Click)
                        Dim cmsQueryMenuItem As ToolStripItem = cms.Items.Add(ItemLists.GetItemList(19371), Nothing, AddressOf QueryToolStripMenuItem_Click)
                        Dim point As Point = PointToClient(MousePosition)
                        cms.Show(Me, point.X, point.Y)
                    End If
                Next
            Next
            End Using
        Catch outer As Exception
            ' A failure is written to the log with the current job's view name rather than shown
            ' to the user.
            Globals.LogException(Globals.LogPath, Globals.CurrentJob.View.ViewName, ItemLists.GetItemList(381143) & outer.Message, False, "", ItemLists.GetItemList(1749), 3162, Globals.Connections.ReturnConnection(Globals.Connections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Clears every link, every source table and every report table, then repaints the empty panel.
    ''' </summary>
    Private Sub BtnClearVoVLinks_Click(sender As Object, e As EventArgs) Handles BtnClearVoVLinks.Click
        ' Does nothing while the progress bar is shown (any visibility other than Never).
        If ProgressBar1.Visibility <> DevExpress.XtraBars.BarItemVisibility.Never Then Return
        Try
            For intVoVTable As Integer = 0 To Globals.Project.VDMSourceTables.Count - 1
                For intLink = 0 To Globals.Project.VDMSourceTables(intVoVTable).Links.Count - 1
                    Dim SourceControl As Control = FindFieldControl(Globals.Project.VDMSourceTables(intVoVTable).Links(intLink).SourceTable, Globals.Project.VDMSourceTables(intVoVTable).Links(intLink).SourceField)
                    ' Paint only colours field controls for links that exist and never clears the
                    ' colour, so both ends are reset here before the link is removed.
                    If SourceControl IsNot Nothing Then SourceControl.BackColor = Color.Transparent
                    Dim DestinationControl As Control = FindFieldControl(Globals.Project.VDMSourceTables(intVoVTable).Links(intLink).DestinationTable, Globals.Project.VDMSourceTables(intVoVTable).Links(intLink).DestinationField)
                    If DestinationControl IsNot Nothing Then DestinationControl.BackColor = Color.Transparent
                Next
                Globals.Project.VDMSourceTables(intVoVTable).Links.Clear()
            Next
            Globals.Project.VDMSourceTables.Clear()
            Globals.Project.ReportTables.Clear()
            PanelVoVs.Invalidate()
        Catch ex As Exception
        End Try
        ' Outside the Try, so the selection is cleared even if clearing the links failed.
        Globals.ClearSelection()
    End Sub
    ''' <summary>
    ''' A table is a panel child keyed by table name, and its fields sit in that table's second
    ''' child (Controls(1)), keyed by field name. Returns Nothing if either name is not found.
    ''' </summary>
    Private Function FindFieldControl(TableName As String, FieldName As String) As Control
        Dim TableControl As Control = PanelVoVs.Controls(TableName)
        If TableControl Is Nothing Then Return Nothing
        Return TableControl.Controls(1).Controls(FieldName)
    End Function
    ''' <summary>
    ''' Rebuilds and draws every link's path on each paint, colours both linked fields, and then
    ''' positions the report tables.
    ''' </summary>
    Private Sub PanelVoVs_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles PanelVoVs.Paint
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            For tables As Integer = 0 To Globals.Project.VDMSourceTables.Count - 1
                For Each Links As VDMTableLink In Globals.Project.VDMSourceTables(tables).Links
                    Dim p As New Pen(Brushes.Black, 5)
                    Dim DefaultPen As Pen = p
                    SourceFieldControl = FindFieldControl(Links.SourceTable, Links.SourceField)
                    DestinationFieldControl = FindFieldControl(Links.DestinationTable, Links.DestinationField)
                    ' A link is drawn only when both field controls exist; otherwise its Path
                    ' stays as it was.
                    If SourceFieldControl IsNot Nothing And DestinationFieldControl IsNot Nothing Then
                        SourceFieldControl.BackColor = Color.LightSteelBlue
                        DestinationFieldControl.BackColor = Color.LightSteelBlue
                        ' The anchor Y is the table's top plus the field's Y, plus the header
                        ' height (outer height minus inner container height), plus 3. For example,
                        ' a table at Y 50 with height 200, an inner height of 170 and a field at Y
                        ' 40 gives 50+40+30+3 = 123.
                        Dim pointSource As Point = SourceFieldControl.Parent.Parent.Location
                        Dim pointDest As Point = DestinationFieldControl.Parent.Parent.Location
                        pointSource.Y += SourceFieldControl.Location.Y + (SourceFieldControl.Parent.Parent.Height - SourceFieldControl.Parent.Height) + 3
                        pointDest.Y += DestinationFieldControl.Location.Y + (DestinationFieldControl.Parent.Parent.Height - DestinationFieldControl.Parent.Height) + 3

                        ' Clamps the anchor to between 20 below the table's top and 15 above its
                        ' bottom, so a field lying outside the visible area, such as one at Y -80
                        ' giving 3, attaches at the edge instead (70 in that example).
                        If pointSource.Y < SourceFieldControl.Parent.Parent.Location.Y + 20 Then
                            pointSource.Y = SourceFieldControl.Parent.Parent.Location.Y + 20
                        ElseIf pointSource.Y > SourceFieldControl.Parent.Parent.Location.Y + SourceFieldControl.Parent.Parent.Height - 15 Then
                            pointSource.Y = SourceFieldControl.Parent.Parent.Location.Y + SourceFieldControl.Parent.Parent.Height - 15
                        End If
                        If pointDest.Y < DestinationFieldControl.Parent.Parent.Location.Y + 20 Then
                            pointDest.Y = DestinationFieldControl.Parent.Parent.Location.Y + 20
                        ElseIf pointDest.Y > DestinationFieldControl.Parent.Parent.Location.Y + +DestinationFieldControl.Parent.Parent.Height - 15 Then
                            pointDest.Y = DestinationFieldControl.Parent.Parent.Location.Y + DestinationFieldControl.Parent.Parent.Height - 15
                        End If
                        Dim graphicsPoints As Point()
                        Dim pointtemp As Point
                        ' If the destination lies to the right, the path runs from the source's
                        ' right edge, 10 px outward, then to 10 px left of the destination, and
                        ' ends at the destination's left edge. For example, a source with right
                        ' edge 250 and a destination at X 400 gives X values 250, 260, 390, 400.
                        If pointDest.X > pointSource.X Then
                            pointtemp = pointDest
                            pointDest.X = DestinationFieldControl.Parent.Parent.Left - 10
                            Dim pointSource2 As Point = pointSource
                            pointSource2.X = SourceFieldControl.Parent.Parent.Right
                            pointSource.X = SourceFieldControl.Parent.Parent.Right + 10
                            graphicsPoints = New Point(3) {pointSource2, pointSource, pointDest, pointtemp}
                        Else
                            pointtemp = pointSource
                            Dim pointDest2 As Point = pointDest
                            pointDest2.X = DestinationFieldControl.Parent.Parent.Right
                            pointDest.X = DestinationFieldControl.Parent.Parent.Right + 10
                            pointSource.X = SourceFieldControl.Parent.Parent.Left - 10
                            graphicsPoints = New Point(3) {pointtemp, pointSource, pointDest, pointDest2}
                        End If
                        Dim path As New Drawing2D.GraphicsPath
                        path.AddLines(graphicsPoints)
                        ' A new path is created on every paint, so the previous one is disposed
                        ' before it is replaced.
                        If Links.Path IsNot Nothing Then Links.Path.Dispose()
                        Links.Path = path
                        If CurrentVoVLink IsNot Nothing Then
                            ' A reference comparison; since Links.Path was just assigned, it is
                            ' true only when CurrentVoVLink is this same link object.
                            If CurrentVoVLink.Path Is Links.Path Then
                                p = New Pen(Brushes.Blue, 6)
                                p.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                                p.LineJoin = Drawing2D.LineJoin.Round
                                e.Graphics.DrawPath(p, CurrentVoVLink.Path)
                            Else
                                ' A type matching none of these cases keeps the initial black pen.
                                Select Case Links.Type
                                    Case ItemLists.GetItemList(19351)
                                        p = New Pen(Brushes.Black, 5)
                                    Case ItemLists.GetItemList(19362)
                                        p = New Pen(Brushes.Orange, 5)
                                    Case ItemLists.GetItemList(19371)
                                        p = New Pen(Brushes.DarkSlateGray, 5)
                                    Case ItemLists.GetItemList(29223)
                                        p = New Pen(Brushes.Green, 5)
                                    Case ItemLists.GetItemList(19342)
                                        p = New Pen(Brushes.Purple, 5)
                                End Select
                                p.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                                p.LineJoin = Drawing2D.LineJoin.Round
                                e.Graphics.DrawPath(p, Links.Path)
                            End If
                        Else
                            Select Case Links.Type
                                Case ItemLists.GetItemList(19351)
                                    p = New Pen(Brushes.Black, 5)
                                Case ItemLists.GetItemList(19362)
                                    p = New Pen(Brushes.Orange, 5)
                                Case ItemLists.GetItemList(19371)
                                    p = New Pen(Brushes.DarkSlateGray, 5)
                                Case ItemLists.GetItemList(29223)
                                    p = New Pen(Brushes.Green, 5)
                                Case ItemLists.GetItemList(19342)
                                    p = New Pen(Brushes.Purple, 5)
                            End Select
                            p.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                            p.LineJoin = Drawing2D.LineJoin.Round
                            e.Graphics.DrawPath(p, Links.Path)
                        End If
                    End If
                    ' The type-coloured pen and the initial black pen are separate objects
                    ' whenever a case matched, so each is disposed here.
                    If p IsNot DefaultPen Then p.Dispose()
                    DefaultPen.Dispose()
                Next
            Next
            ' Report tables are positioned after the links are drawn, on every paint.
            PositionReportsTables()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When the view's type changes to one of three item-list values, finds the job with the same
    ''' view name, stores the new type and its control, and rebinds the grid to its settings. The
    ''' actual rebuild is left to CellValueChanged through UpdateView.
    ''' </summary>
    Private Sub PropertyGridView_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridView.CellValueChanging
        Try
            UpdateView = False
            Dim VoVViewInfo As VoVViewInfo = PropertyGridView.SelectedObject
            If VoVViewInfo.Type <> e.Value Then
                If e.Value = ItemLists.GetItemList(14735) Or e.Value = ItemLists.GetItemList(18175) Or e.Value = ItemLists.GetItemList(170593) Then
                    For intVoV As Integer = 0 To Globals.Project.VoVJobs.Count - 1
                        If VoVViewInfo.ViewName = Globals.Project.VoVJobs(intVoV).ViewName Then
                            CurrentView = Globals.Project.VoVJobs(intVoV)
                            CurrentView.VoVViewSettings.Type = e.Value
                            CurrentViewControl = PanelVoVs.Controls(CurrentView.ViewName)
                            PropertyGridView.SelectedObject = CurrentView.VoVViewSettings
                            Exit For
                        End If
                    Next
                    ' Set even if no job matched the view name.
                    UpdateView = True
                    PanelVoVs.Invalidate()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' If the edited row matches the item-list name, the view is renamed to its ViewPath in both
    ''' the grid object and the project job. The job is found by the old name, so the match must
    ''' come before the rename.
    ''' </summary>
    Private Sub PropertyGridView_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridView.CellValueChanged
        Try
            If e.Row.Name = ItemLists.GetItemList(398152) Then
                Dim VoVViewInfo As VoVViewInfo = PropertyGridView.SelectedObject
                For intVoV As Integer = 0 To Globals.Project.VoVJobs.Count - 1
                    If VoVViewInfo.ViewName = Globals.Project.VoVJobs(intVoV).ViewName Then
                        VoVViewInfo.ViewName = VoVViewInfo.ViewPath
                        Globals.Project.VoVJobs(intVoV).ViewName = VoVViewInfo.ViewPath
                        Exit For
                    End If
                Next
            End If
            If UpdateView = True Then
                ' PerformClick runs the whole clear handler, including its early return while the
                ' progress bar is shown.
                BtnClearVoVLinks.PerformClick()
                PanelVoVs.Controls.Remove(CurrentViewControl)
                ' The old control is removed and disposed before CreateVoVView builds the
                ' replacement from CurrentView.
                CurrentViewControl.Dispose()
                CurrentViewControl = Nothing
                CreateVoVView(CurrentView)
                UpdateView = False
                CurrentViewControl = Nothing
            End If
            Globals.ClearSelection()
        Catch ex As Exception
            ' Unlike the other handlers, errors here are shown to the user.
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
End Namespace
