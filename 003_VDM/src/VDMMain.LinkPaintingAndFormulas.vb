' Paints table-join links on the linking panel, builds VoV column order and grouping from a view,
' resets and refills the VoV builder, drives the formula editor, shows generated SQL and encrypts
' setting values. The paint handler routes each link between two field labels, stores that route
' in the link's Path for selection tests, and passes it to DrawLinkPathWithArrow.
' GetGroupsAndSumColumns reads the grouped and summary lists only after CreateGroupStatement and
' CreateSummaryStatement have run. ResetFormVoVBuilder empties VDMViewArray and replaces
' CurrentVoVBuilder, whose jobs PopulateViewOfViewsForm then walks one by one. Option Compare Text
' makes the string Select Case and = tests here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Math
Imports System.Resources
Imports System.Runtime.InteropServices

Imports CoreWCF
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.Utils.Imaging
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraGauges.Core.Model
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraInfoWindow
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraTab

Imports Microsoft.Web.WebView2.Core

Imports Newtonsoft.Json

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Draws a link as a line ending in a filled arrow head. Each part gets a halo in the
    ''' background colour first, so the link stands clear of lines it crosses. The direction comes
    ''' from the last two points. The line's last point is pulled back behind the arrow base so its
    ''' flat end hides under the head. linkPath is drawn only when those two points coincide;
    ''' otherwise the line is rebuilt from points. The caller's pen is left with flat caps and round
    ''' joins.
    ''' </summary>
    Private Sub DrawLinkPathWithArrow(g As Graphics, linkPath As Drawing2D.GraphicsPath, points() As Point, pen As Pen)

        ' Nothing is drawn when an argument is missing or when fewer than two points leave no
        ' direction to point the arrow.
        If g Is Nothing OrElse linkPath Is Nothing OrElse points Is Nothing OrElse points.Length < 2 OrElse pen Is Nothing Then Return

        Dim endPoint As PointF = CType(points(points.Length - 1), PointF)
        Dim fromPoint As PointF = CType(points(points.Length - 2), PointF)
        Dim dx As Single = endPoint.X - fromPoint.X
        Dim dy As Single = endPoint.Y - fromPoint.Y
        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

        ' Flat caps keep the line from poking out past its shortened end under the arrow head, and
        ' round joins smooth the route's corners.
        pen.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.NoAnchor, Drawing2D.DashCap.Flat)
        pen.LineJoin = Drawing2D.LineJoin.Round

        ' The halo uses the panel's background, or the system control colour when there is no
        ' panel, so masking erases whatever lies under the link.
        Dim linkBackColor As Color = If(PanelLinking Is Nothing, SystemColors.Control, PanelLinking.BackColor)

        ' When the last segment is under 0.01 px, the unit direction would divide by almost zero.
        ' The path is then drawn with its halo and no arrow head.
        If length <= 0.01F Then
            ' The halo is wider than the line by at least 3 px, so a 2 px pen gets a 5 px halo.
            ' Pens wider than about 6.7 px instead add 45 percent of their width.
            Using guideMaskPen As New Pen(linkBackColor, pen.Width + Math.Max(3.0F, pen.Width * 0.45F))
                guideMaskPen.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.NoAnchor, Drawing2D.DashCap.Flat)
                guideMaskPen.LineJoin = Drawing2D.LineJoin.Round
                g.DrawPath(guideMaskPen, linkPath)
            End Using
            g.DrawPath(pen, linkPath)
            Return
        End If

        ' Unit vector of the last segment; every arrow coordinate below is measured along it or
        ' across it.
        Dim unitX As Single = dx / length
        Dim unitY As Single = dy / length
        Dim scale As Single = CurrentDpiScale(PanelLinking)
        ' Worked sizes at scale 1 with a 2 px pen: arrowLength = min(length, max(13, 4.9)) = 13
        ' and arrowHalfWidth = max(8.5, 3.1) = 8.5. The head is never longer than the last
        ' segment, so a short final segment gives a shorter head.
        Dim arrowLength As Single = Math.Min(length, Math.Max(13.0F * scale, pen.Width * 2.45F))
        Dim arrowHalfWidth As Single = Math.Max(8.5F * scale, pen.Width * 1.55F)
        Dim arrowBaseX As Single = endPoint.X - unitX * arrowLength
        Dim arrowBaseY As Single = endPoint.Y - unitY * arrowLength
        ' Rotating the direction by 90 degrees gives the axis along which the two base corners of
        ' the head are spread.
        Dim perpendicularX As Single = -unitY
        Dim perpendicularY As Single = unitX
        ' The line runs lineCapOverlap past the arrow base, so no gap shows between line and head.
        ' With the 13 px head above, overlap = min(4.55, max(2, 0.7)) = 2, so the line ends 11 px
        ' before the tip.
        Dim lineCapOverlap As Single = Math.Min(arrowLength * 0.35F, Math.Max(2.0F, pen.Width * 0.35F))
        Dim lineEndX As Single = arrowBaseX + unitX * lineCapOverlap
        Dim lineEndY As Single = arrowBaseY + unitY * lineCapOverlap
        ' points is copied so that the caller's array, which also built the stored path, keeps its
        ' true end point. Only the copy's last point is moved.
        Dim linePoints() As Point = New Point(points.Length - 1) {}

        Array.Copy(points, linePoints, points.Length)
        linePoints(linePoints.Length - 1) = Point.Round(New PointF(lineEndX, lineEndY))

        ' The shortened line gets its background halo first and the coloured stroke second, so the
        ' stroke stays visible on top.
        Using linePath As New Drawing2D.GraphicsPath()
            linePath.AddLines(linePoints)
            Using guideMaskPen As New Pen(linkBackColor, pen.Width + Math.Max(3.0F, pen.Width * 0.45F))
                guideMaskPen.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.NoAnchor, Drawing2D.DashCap.Flat)
                guideMaskPen.LineJoin = Drawing2D.LineJoin.Round
                g.DrawPath(guideMaskPen, linePath)
            End Using
            g.DrawPath(pen, linePath)
        End Using

        ' The head triangle has its tip on the real end point and base corners arrowHalfWidth
        ' either side of the base point.
        Dim arrowPoints() As PointF = New PointF() {
            endPoint,
            New PointF(arrowBaseX + perpendicularX * arrowHalfWidth, arrowBaseY + perpendicularY * arrowHalfWidth),
            New PointF(arrowBaseX - perpendicularX * arrowHalfWidth, arrowBaseY - perpendicularY * arrowHalfWidth)
        }

        ' The halo triangle is at least 2 px larger on each side and its tip sits 2 px beyond the
        ' end. With the numbers above it is 15 px long, so its base lines up with the head's base
        ' 13 px behind the end. It is 21 px wide against the head's 17 px.
        Dim arrowFillHalfWidth As Single = arrowHalfWidth + Math.Max(2.0F, pen.Width * 0.45F)
        Dim arrowFillLength As Single = arrowLength + Math.Max(2.0F, pen.Width * 0.45F)
        Dim arrowFillStartOverlap As Single = Math.Max(2.0F, pen.Width * 0.35F)
        Dim arrowFillStartX As Single = endPoint.X + unitX * arrowFillStartOverlap
        Dim arrowFillStartY As Single = endPoint.Y + unitY * arrowFillStartOverlap
        Dim arrowFillBaseX As Single = arrowFillStartX - unitX * arrowFillLength
        Dim arrowFillBaseY As Single = arrowFillStartY - unitY * arrowFillLength
        Dim arrowFillPoints() As PointF = New PointF() {
            New PointF(arrowFillStartX, arrowFillStartY),
            New PointF(arrowFillBaseX + perpendicularX * arrowFillHalfWidth, arrowFillBaseY + perpendicularY * arrowFillHalfWidth),
            New PointF(arrowFillBaseX - perpendicularX * arrowFillHalfWidth, arrowFillBaseY - perpendicularY * arrowFillHalfWidth)
        }

        ' The halo triangle is filled before the head, so the head paints over it.
        Using guideBrush As New SolidBrush(linkBackColor)
            g.FillPolygon(guideBrush, arrowFillPoints)
        End Using
        ' The head is filled with the pen's brush so it matches the line colour.
        Using arrowBrush As Brush = pen.Brush
            g.FillPolygon(arrowBrush, arrowPoints)
        End Using

    End Sub

    ''' <summary>
    ''' Redraws every table link on each paint. For each link of each source table it finds the two
    ''' field labels, highlights them, computes a four-point route between the table panels and
    ''' draws it. Any exception ends the pass silently, keeping what was drawn so far.
    ''' </summary>
    Private Sub PanelLinking_Paint(sender As Object, e As Windows.Forms.PaintEventArgs) Handles PanelLinking.Paint

        Try
            ' The clear happens before the bulk-loading check, so while tables are being bulk
            ' loaded the panel shows only its background.
            e.Graphics.Clear(PanelLinking.BackColor)
            If LinkingTableBulkLoading Then
                Return
            End If
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            For t As Integer = 0 To GlobalVars.RunInfo.View.VDMSourceTables.Count - 1
                For Each o As VDMTableLink In GlobalVars.RunInfo.View.VDMSourceTables(t).Links
                    ' A black default pen is made for each link; myPen1 is replaced when the link
                    ' is drawn, and both are disposed at the end of the iteration.
                    Dim myPen1 As New Pen(Brushes.Black, LinkingLineWidth(False))
                    Dim DefaultPen As Pen = myPen1
                    ' Controls are looked up by name: the table panel, then its fourth child
                    ' control, then the field label. A link whose table is missing is skipped.
                    StartControl = Nothing
                    EndControl = Nothing
                    ' The resets above matter because StartControl and EndControl are class
                    ' members, not locals; without them, a link whose tables are absent would
                    ' reuse the previous link's labels.
                    If PanelLinking.Controls.ContainsKey(o.SourceTable) AndAlso PanelLinking.Controls.ContainsKey(o.DestinationTable) Then
                        StartControl = PanelLinking.Controls.Item(o.SourceTable).Controls.Item(3).Controls.Item(o.SourceField)
                        EndControl = PanelLinking.Controls.Item(o.DestinationTable).Controls.Item(3).Controls.Item(o.DestinationField)
                    End If

                    If StartControl IsNot Nothing And EndControl IsNot Nothing Then
                        ' Both labels of a drawable link get the linked back colour and the hover
                        ' fore colour, marking them as joined.
                        ApplyLinkingFieldColors(CType(StartControl, LabelControl), LinkingFieldLinkedBackColor(), LinkingFieldHoverForeColor())
                        ApplyLinkingFieldColors(CType(EndControl, LabelControl), LinkingFieldLinkedBackColor(), LinkingFieldHoverForeColor())
                        ' Anchor Y = table panel top + label Y + the header height (outer panel
                        ' height minus inner container height) + 3 px. Example at scale 1: a table
                        ' at Y 100, 200 high with a 170 px container and a label at Y 40 gives 100
                        ' + 40 + 30 + 3 = 173.
                        Dim PointFrom As Point = StartControl.Parent.Parent.Location
                        Dim PointTo As Point = EndControl.Parent.Parent.Location
                        PointFrom.Y = PointFrom.Y + StartControl.Location.Y + (StartControl.Parent.Parent.Height - StartControl.Parent.Height) + DpiPx(3, PanelLinking)
                        PointTo.Y = PointTo.Y + EndControl.Location.Y + (EndControl.Parent.Parent.Height - EndControl.Parent.Height) + DpiPx(3, PanelLinking)

                        ' Clamps the anchor to the table's own extent: no higher than 20 px below
                        ' its top (120 for a table at Y 100) and no lower than its bottom minus
                        ' DpiPx(ParameterLibraryDeleteMenuImageIndex).
                        If PointFrom.Y >= StartControl.Parent.Parent.Location.Y + DpiPx(20, PanelLinking) Then
                            If PointFrom.Y <= StartControl.Parent.Parent.Location.Y + StartControl.Parent.Parent.Height - DpiPx(ParameterLibraryDeleteMenuImageIndex, PanelLinking) Then
                            Else
                                PointFrom.Y = StartControl.Parent.Parent.Location.Y + StartControl.Parent.Parent.Height - DpiPx(ParameterLibraryDeleteMenuImageIndex, PanelLinking)
                            End If
                        Else
                            PointFrom.Y = StartControl.Parent.Parent.Location.Y + DpiPx(20, PanelLinking)
                        End If

                        ' Same clamp for the destination anchor, measured against the destination
                        ' table panel.
                        If PointTo.Y >= EndControl.Parent.Parent.Location.Y + DpiPx(20, PanelLinking) Then
                            If PointTo.Y <= EndControl.Parent.Parent.Location.Y + EndControl.Parent.Parent.Height - DpiPx(ParameterLibraryDeleteMenuImageIndex, PanelLinking) Then
                            Else
                                PointTo.Y = EndControl.Parent.Parent.Location.Y + EndControl.Parent.Parent.Height - DpiPx(ParameterLibraryDeleteMenuImageIndex, PanelLinking)
                            End If
                        Else
                            PointTo.Y = EndControl.Parent.Parent.Location.Y + DpiPx(20, PanelLinking)
                        End If


                        ' Destination to the right: the route leaves the source table's right
                        ' edge, steps 10 px out, crosses to 10 px before the destination's left
                        ' edge, then enters it.
                        If PointTo.X > PointFrom.X Then
                            Dim temp As Point
                            ' temp holds PointTo before its X changes, which is still the
                            ' destination table's left edge. The arrow tip lands there.
                            temp = PointTo
                            PointTo.X = EndControl.Parent.Parent.Left _
                            - DpiPx(10, PanelLinking)
                            Dim temp1 As Point
                            temp1 = PointFrom
                            temp1.X = StartControl.Parent.Parent.Right
                            PointFrom.X = StartControl.Parent.Parent.Right _
                            + DpiPx(10, PanelLinking)
                            Dim pa As Point()
                            ' Example at scale 1 for a source spanning X 50 to 250 and a
                            ' destination at X 400: (250, ya), (260, ya), (390, yb), (400, yb).
                            pa = {temp1, PointFrom, PointTo, temp}
                            Dim pathVDM As New Drawing2D.GraphicsPath
                            pathVDM.AddLines(pa)
                            ' The previous route is disposed and replaced on every paint, so
                            ' o.Path always matches the current layout.
                            If o.Path IsNot Nothing Then o.Path.Dispose()
                            o.Path = pathVDM
                            If SelectedLink IsNot Nothing Then
                                ' Because o.Path was just replaced with a fresh object, this
                                ' reference test holds when SelectedLink is this same link. The
                                ' selected link is drawn in blue at the selected width.
                                If SelectedLink.Path Is o.Path Then
                                    myPen1 = New Pen(Brushes.Blue, LinkingLineWidth(True))
                                    DrawLinkPathWithArrow(e.Graphics, SelectedLink.Path, pa, myPen1)
                                Else
                                    ' Pen colour follows the join type. A type not listed keeps
                                    ' the default black pen. Right joins take their colour from
                                    ' LinkingJoinColor.
                                    Select Case o.Type
                                        Case "Equal"
                                            myPen1 = New Pen(Brushes.Black, LinkingLineWidth(False))
                                        Case "Left"
                                            myPen1 = New Pen(Brushes.Orange, LinkingLineWidth(False))
                                        Case "Right"
                                            myPen1 = New Pen(LinkingJoinColor("Right"), LinkingLineWidth(False))
                                        Case "Implicit"
                                            myPen1 = New Pen(Brushes.Green, LinkingLineWidth(False))
                                        Case "Full"
                                            myPen1 = New Pen(Brushes.Purple, LinkingLineWidth(False))
                                    End Select
                                    DrawLinkPathWithArrow(e.Graphics, o.Path, pa, myPen1)
                                End If
                            Else
                                Select Case o.Type
                                    Case "Equal"
                                        myPen1 = New Pen(Brushes.Black, LinkingLineWidth(False))
                                    Case "Left"
                                        myPen1 = New Pen(Brushes.Orange, LinkingLineWidth(False))
                                    Case "Right"
                                        myPen1 = New Pen(LinkingJoinColor("Right"), LinkingLineWidth(False))
                                    Case "Implicit"
                                        myPen1 = New Pen(Brushes.Green, LinkingLineWidth(False))
                                    Case "Full"
                                        myPen1 = New Pen(Brushes.Purple, LinkingLineWidth(False))
                                End Select
                                DrawLinkPathWithArrow(e.Graphics, o.Path, pa, myPen1)
                            End If
                        Else
                            ' Destination level with or left of the source: the route leaves the
                            ' source's left edge, steps 10 px out, and enters the destination's
                            ' right edge with the arrow pointing left. Example: a source from X
                            ' 400 to 600 and a destination from X 50 to 250 give (400, ya), (390,
                            ' ya), (260, yb), (250, yb).
                            Dim temp As Point
                            temp = PointFrom
                            Dim temp1 As Point
                            temp1 = PointTo
                            temp1.X = EndControl.Parent.Parent.Right
                            PointTo.X = EndControl.Parent.Parent.Right _
                             + DpiPx(10, PanelLinking)
                            PointFrom.X = StartControl.Parent.Parent.Left _
                             - DpiPx(10, PanelLinking)
                            Dim pa As Point()
                            pa = {temp, PointFrom, PointTo, temp1}
                            Dim pathVDM As New Drawing2D.GraphicsPath
                            pathVDM.AddLines(pa)
                            If o.Path IsNot Nothing Then o.Path.Dispose()
                            o.Path = pathVDM
                            If SelectedLink IsNot Nothing Then
                                If SelectedLink.Path Is o.Path Then
                                    myPen1 = New Pen(Brushes.Blue, LinkingLineWidth(True))
                                    DrawLinkPathWithArrow(e.Graphics, SelectedLink.Path, pa, myPen1)
                                Else
                                    Select Case o.Type
                                        Case "Equal"
                                            myPen1 = New Pen(Brushes.Black, LinkingLineWidth(False))
                                        Case "Left"
                                            myPen1 = New Pen(Brushes.Orange, LinkingLineWidth(False))
                                        Case "Right"
                                            myPen1 = New Pen(LinkingJoinColor("Right"), LinkingLineWidth(False))
                                        Case "Implicit"
                                            myPen1 = New Pen(Brushes.Green, LinkingLineWidth(False))
                                        Case "Full"
                                            myPen1 = New Pen(Brushes.Purple, LinkingLineWidth(False))
                                    End Select
                                    DrawLinkPathWithArrow(e.Graphics, o.Path, pa, myPen1)
                                End If
                            Else
                                Select Case o.Type
                                    Case "Equal"
                                        myPen1 = New Pen(Brushes.Black, LinkingLineWidth(False))
                                    Case "Left"
                                        myPen1 = New Pen(Brushes.Orange, LinkingLineWidth(False))
                                    Case "Right"
                                        myPen1 = New Pen(LinkingJoinColor("Right"), LinkingLineWidth(False))
                                    Case "Implicit"
                                        myPen1 = New Pen(Brushes.Green, LinkingLineWidth(False))
                                    Case "Full"
                                        myPen1 = New Pen(Brushes.Purple, LinkingLineWidth(False))
                                End Select
                                DrawLinkPathWithArrow(e.Graphics, o.Path, pa, myPen1)
                            End If
                        End If
                    End If
                    ' The typed pen is disposed only when it differs from the default, so the
                    ' default pen is never disposed twice.
                    If myPen1 IsNot DefaultPen Then myPen1.Dispose()
                    DefaultPen.Dispose()
                Next
            Next
            ' UpdateTableLocations(False, False) runs after each complete pass. It is skipped
            ' during bulk loading and when an exception ends the pass.
            UpdateTableLocations(False, False)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Accepts any drag over the column order list as a move, without looking at the dragged data.
    ''' </summary>
    Private Sub LstVoVColumnOrder_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)

        Try
            e.Effect = System.Windows.Forms.DragDropEffects.Move
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Appends column keys for a view to CurrentVoVBuilder.VoVColumnOrder, then adds the view to
    ''' VoVJobs. A key is the view's file name without folder or extension joined directly to the
    ''' field name, so view "C:\Views\Sales.vdm" with field "dbo.Orders.Region" gives "SalesRegion".
    ''' An exception before the last step shows an error, and the view stays out of VoVJobs.
    ''' </summary>
    Private Sub GetGroupsAndSumColumns(VoVView As ViewInfo)

        Try
            ' In SingleSummary mode every group and summary entry is keyed by its last dotted
            ' part, with no duplicate check.
            If GlobalVars.CurrentVoVBuilder.VoVOption = "SingleSummary" Then
                For t As Integer = 0 To VoVView.GroupBy.Count - 1
                    Dim AuxText As String() = VoVView.GroupBy(t).Split(".")
                    GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(AuxText.Count - 1))
                Next
                For t As Integer = 0 To VoVView.Summary.Count - 1
                    Dim AuxText As String() = VoVView.Summary(t).Split(".")
                    GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(AuxText.Count - 1))
                Next
            End If

            ' CreateGroupStatement must run first, because the loop below reads the
            ' VDMCSGroupedFieldsName list that is inspected after it.
            CreateGroupStatement()
            ' Grouped fields are copied into the view's GroupBy only when the view arrived with no
            ' groupings, so an existing grouping is neither extended nor doubled.
            Dim item As Boolean = True
            If VoVView.GroupBy.Count > 0 Then
                item = False
            End If

            For t As Integer = 0 To GlobalVars.VDMCSGroupedFieldsName.Count - 1
                Dim AuxText As String() = Split(GlobalVars.VDMCSGroupedFieldsName(t).Value, ".")
                ' Only two- or three-part names are used, taking the last part: "Orders.Region"
                ' and "dbo.Orders.Region" both give "Region". Other shapes are skipped, and keys
                ' already in the order are not added again.
                Select Case AuxText.Count
                    Case 2
                        If Not GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Contains(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(1)) Then
                            GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(1))
                        End If
                        If item Then
                            VoVView.GroupBy.Add(AuxText(1))
                        End If
                    Case 3
                        If Not GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Contains(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(2)) Then
                            GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & AuxText(2))
                        End If
                        If item Then
                            VoVView.GroupBy.Add(AuxText(2))
                        End If
                End Select
            Next
            CreateSummaryStatement()
            For t As Integer = 0 To GlobalVars.VDMCSSummaryFieldsName.Count - 1
                ' Without a returned name the key is the upper-cased function wrapped round the
                ' value. Function "sum" on "Amount" in Sales.vdm gives "SalesSUM(Amount)". With a
                ' returned name, that name follows the view name.
                If GlobalVars.VDMCSSummaryFieldsName(t).ReturnedName = "" Then
                    GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & GlobalVars.VDMCSSummaryFieldsName(t).SelectedFunction.ToUpper & "(" & GlobalVars.VDMCSSummaryFieldsName(t).Value & ")")
                Else
                    GlobalVars.CurrentVoVBuilder.VoVColumnOrder.Add(Path.GetFileNameWithoutExtension(VoVView.ViewName) & GlobalVars.VDMCSSummaryFieldsName(t).ReturnedName)
                End If
            Next
            GlobalVars.CurrentVoVBuilder.VoVJobs.Add(VoVView)
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("Unable to load the View. ", "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Puts the VoV builder back in its empty state: file names, selections, formatting and the
    ''' view list are cleared, and every panel control on PanelVoVs except Panel1 is removed and
    ''' disposed.
    ''' </summary>
    Private Sub ResetFormVoVBuilder()

        iSaveAs.Enabled = False
        GlobalVars.ViewChangesMade = False
        OpenFileDialogVDMView.FileName = ""
        OpenFileDialogVoV.FileName = ""
        SelectedVoV = ""
        SelectedVDMView = ""
        Me.Text = "VoV (View of Views) Builder"
        SelectedVoVFormatting.Clear()
        VDMViewArray.Clear()
        GlobalVars.VoVRebuilt = False
        ' A fresh ViewInfo drops all jobs and column order. The property grid is rebound so it
        ' edits the new settings rather than the discarded ones.
        GlobalVars.CurrentVoVBuilder = New ViewInfo
        PropertyGridVoV.SelectedObject = GlobalVars.CurrentVoVBuilder.VoVSettings
        PropertyGridView.SelectedObject = Nothing

        ' The left offset restarts at 25 scaled by widthscale.
        GlobalVars.VoVLastPanelLeftValue = 25 * GlobalVars.widthscale
        ' Controls are removed from the collection being enumerated. Six passes each take whatever
        ' panel controls remain, so any passed over while the collection shrinks are caught by a
        ' later pass.
        For k As Integer = 0 To 5
            For Each ctl As Control In PanelVoVs.Controls
                If TypeOf ctl Is PanelControl And ctl.Name <> "Panel1" Then
                    PanelVoVs.Controls.Remove(ctl)
                    ctl.Dispose()
                End If
            Next
        Next
        PanelVoVs.Invalidate()

    End Sub

    ''' <summary>
    ''' Rebuilds the VoV panel from CurrentVoVBuilder.VoVJobs, filling in a missing view path and
    ''' connection for each job before CreateVoVView draws it. VDMViewArray is appended to here and
    ''' never cleared; ResetFormVoVBuilder is what empties it.
    ''' </summary>
    Private Sub PopulateViewOfViewsForm()

        Try
            ' Layout counters restart so the first job's panel is placed at the left margin and
            ' panel counting starts at zero.
            GlobalVars.VoVLastPanelLeftValue = 25 * GlobalVars.widthscale
            GlobalVars.GraphicalLinkPanelCount = 0
            For t As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
                VDMViewArray.Add(GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName)
                GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.Type = GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVSummaryType
                ' Only a blank path is derived, and in that case ViewName is copied into the
                ' settings too.
                If GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.ViewPath = "" Then
                    ' The suffix test upper-cases the name first, so ".vdm" in any case counts.
                    If GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName.ToUpper.EndsWith(".VDM") Then
                        GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.ViewPath = GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName
                    Else

                        ' Without a .VDM suffix the path is the name up to its last underscore,
                        ' e.g. "Sales_2" gives "Sales". A name with no underscore is its own path.
                        Dim i As Integer = GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName.LastIndexOf("_")
                        If i < 0 Then i = GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName.Length
                        GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.ViewPath = GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName.Substring(0, i)
                    End If
                    GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.ViewName = GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName

                End If
                ' Fills a blank connection from ViewConnectionList entries of the form
                ' "name||connection", matching the name against the file part of ViewName.
                ' "Sales.vdm||Main" gives "Main" for "C:\Views\Sales.vdm". The first match wins,
                ' and an entry that cannot be read is skipped by the inner Try.
                If GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.Connection = "" Then
                    For i As Integer = 0 To GlobalVars.CurrentVoVBuilder.ViewConnectionList.Count - 1
                        Try
                            Dim AuxText As String() = Split(GlobalVars.CurrentVoVBuilder.ViewConnectionList(i), "||")
                            If AuxText(0) = Path.GetFileName(GlobalVars.CurrentVoVBuilder.VoVJobs(t).ViewName) Then
                                GlobalVars.CurrentVoVBuilder.VoVJobs(t).VoVViewSettings.Connection = AuxText(1)
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' CreateVoVView receives the job only after its path and connection are settled.
                CreateVoVView(GlobalVars.CurrentVoVBuilder.VoVJobs(t))
            Next
            ' VoVOption is mirrored into the settings object so the property grid shows the loaded
            ' value.
            GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption = GlobalVars.CurrentVoVBuilder.VoVOption
            PropertyGridVoV.SelectedObject = GlobalVars.CurrentVoVBuilder.VoVSettings
            PanelVoVs.Invalidate()

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("Unable to load the VoV: " & ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Only letters, digits and control characters (so Backspace still works) get through. Spaces,
    ''' underscores and punctuation are blocked with a message. Letters and digits from any script
    ''' pass.
    ''' </summary>
    Private Sub TxtFormulaName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtFormulaName.KeyPress
        If (Not (Char.IsDigit(e.KeyChar) Or Char.IsLetter(e.KeyChar) Or Char.IsControl(e.KeyChar))) Then
            e.Handled = True
            XtraMessageBox.Show("Special characters are not allowed in the Formula Name field.", "No Special Characters")
        End If
    End Sub

    ''' <summary>
    ''' Shows help text for the chosen function; matching ignores case, and no selection or an
    ''' unlisted value clears the label.
    ''' </summary>
    Private Sub CmbFormulaFunction_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFormulaFunction.SelectedIndexChanged

        Select Case cmbFormulaFunction.EditValue
            Case "COMPUTE"
                lblExample.Text = "The COMPUTE method is the default function for formulas.  You can perform" & vbNewLine _
                & "mathematical computations, string functions, CONVERT, IIF, ISNULL, LEN, " & vbNewLine _
                & "SUBSTRING and TRIM.  COMPUTE will process the formula as entered." & vbNewLine _
                & vbNewLine _
                & "The following mathematical operators are allowed: <  >  <=  >=  <>  =  IN  LIKE " & vbNewLine _
                & vbNewLine _
                & "The following arithmetic operators are also supported:" & vbNewLine _
                & "+ (addition)   - (subtraction)   * (multiplication)   / (division)   % (modulus) " & vbNewLine _
                   & vbNewLine _
                & "Example: (Field1 * Field2) + (Field3 / Field 4)"
            Case "CONVERT"
                lblExample.Text = "Converts an expression to a specified Type. The following types are supported:" & vbNewLine _
                & "System.Boolean, System.Byte, System.Char, System.DateTime, System.Decimal, System.Double" & vbNewLine _
                & "System.Int32, System.Int64, System.Int16, System.Single, System.String" & vbNewLine _
                & vbNewLine _
                & "Example: CONVERT(expression, type)"
            Case "DATEDIFF"
                lblExample.Text = "The DATEDIFF function allows you to calculate the difference between two dates in number of" & vbNewLine _
                & "days, weeks, months or years. Allowed DateInterval values: DAY, WEEK, MONTH and YEAR." & vbNewLine _
                & "@Date may be used in pace of the current date." & vbNewLine _
                & vbNewLine _
                & "Example: DateDiff(DateInterval, Date1, Date2)"
            Case "DATEPART"
                lblExample.Text = "The DATEPART function allows you to parse a given date.  The following epressions are" & vbNewLine _
                & "supported: DAY, DAYOFYEAR, MONTH, QUARTER, WEEKDAY, WEEKOFYEAR and YEAR." & vbNewLine _
                & "NEXT or PRIOR may also be prefixed to each (ie NEXTDAY, PRIORWEEK)" & vbNewLine _
                & vbNewLine _
                & "Usage: (expression, field)" & vbNewLine _
                & vbNewLine _
                & "Example: (DAY, Assigned_Date)" & vbNewLine _
                & "Example: (PRIORYEAR, Assigned_Date)"
            Case "IIF"
                lblExample.Text = "The IIF function returns one of two values depending on the result of an expression." & vbNewLine _
                & vbNewLine _
                & "Example: IIF(Expression as Boolean, TruePart, FalsePart)"
            Case "ISNULL"
                lblExample.Text = "The ISNULL function Checks an expression and returns the checked expression or " & vbNewLine _
                & "an alternate value." & vbNewLine _
                & vbNewLine _
                & "Example: ISNULL(expression, alternatevalue)"
            Case "LEN"
                lblExample.Text = "The LEN function returns the Length of a string." & vbNewLine _
                & vbNewLine _
                & "Example: LEN(expression)"
            Case "SUBSTRING"
                lblExample.Text = "The SUBSTRING function returns the sub-string of a value, starting at a defined point." & vbNewLine _
                & "in the string" & vbNewLine _
                & vbNewLine _
                & "Example: SUBSTRING(expression, start, length)"
            Case "TRIM"
                lblExample.Text = "The TRIM function removed all leading and trailing blank characters like \r, \n, \t, ' '." & vbNewLine _
                & vbNewLine _
                & "Example: TRIM(expression)"
            Case Else
                lblExample.Text = ""
        End Select

    End Sub

    ''' <summary>
    ''' A Windows Forms TreeNode's ToString is "TreeNode: " followed by its text, so Mid from 11
    ''' takes just the text. The text is appended to the formula with no separator, and only if it
    ''' does not already appear anywhere in it. A double-click with no node selected throws, and the
    ''' exception is swallowed.
    ''' </summary>
    Private Sub TvFormulas_DoubleClick(sender As Object, e As EventArgs) Handles tvFormulas.DoubleClick

        Try
            If InStr(txtFormula.Text, Mid(tvFormulas.SelectedNode.ToString, 11, tvFormulas.SelectedNode.ToString.Length)) = 0 Then
                txtFormula.Text = txtFormula.Text & Mid(tvFormulas.SelectedNode.ToString, 11, tvFormulas.SelectedNode.ToString.Length)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Restores the formula inputs to their defaults, with the detail formula type preselected.
    ''' </summary>
    Private Sub ResetFormFormulas()

        txtFormulaName.Text = ""
        txtFormula.Text = ""
        lblExample.Text = ""
        chkDetailFormula.Checked = True
        chkSummaryFormula.Checked = False
        cmbFormulaFunction.EditValue = Nothing
        cmbDataType.EditValue = Nothing
        txtFormulaName.Focus()

    End Sub

    ''' <summary>
    ''' Checking either box clears the other, but clearing one does not check the other, so both can
    ''' end up unchecked. The other handler runs again but does nothing, because its box is now
    ''' unchecked.
    ''' </summary>
    Private Sub ChkDetailFormula_CheckedChanged(sender As Object, e As EventArgs) Handles chkDetailFormula.CheckedChanged
        If chkDetailFormula.Checked Then
            chkSummaryFormula.Checked = False
        End If
    End Sub

    Private Sub ChkSummaryFormula_CheckedChanged(sender As Object, e As EventArgs) Handles chkSummaryFormula.CheckedChanged
        If chkSummaryFormula.Checked Then
            chkDetailFormula.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Shows generated SQL: ExecuteQuery is cleared before SearchData, and the strings it leaves in
    ''' VDMMasterDeskSearchString are appended, each followed by a blank line. The text box is not
    ''' emptied first, so repeated clicks accumulate. With no strings, the default connection's
    ''' query replaces the text, trimmed of trailing whitespace.
    ''' </summary>
    Private Sub BtnAdvDetails_Click(sender As Object, e As EventArgs) Handles btnShowAdvancedDetail.ItemClick

        ExecuteQuery = False
        ' The default connection is captured before SearchData runs.
        Dim SQLConnectionDefault As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
        SearchData()
        If VDMMasterDeskSearchString.Count > 0 Then
            For i As Integer = 0 To VDMMasterDeskSearchString.Count - 1
                txtSQLAdvancedDetails.Text = txtSQLAdvancedDetails.Text & VDMMasterDeskSearchString.Item(i) & vbNewLine & vbNewLine
            Next
        Else
            txtSQLAdvancedDetails.Text = SQLConnectionDefault.Query.TrimEnd
        End If

    End Sub

    ''' <summary>
    ''' Summary counterpart: after SearchData, GlobalVars.SearchStringSummary replaces the text.
    ''' </summary>
    Private Sub BtnShowAdvancedSummary_Click(sender As Object, e As EventArgs)

        ExecuteQuery = False
        SearchData()
        txtSQLAdvancedDetails.Text = GlobalVars.SearchStringSummary.TrimEnd

    End Sub

    ''' <summary>
    ''' Encrypts PlainText with a Simple3Des keyed by Password and stores the result in the member
    ''' named by VariableName, matched without regard to case. For an unlisted name the result is
    ''' discarded.
    ''' </summary>
    Public Sub PasswordEncoding(PlainText As String, Password As String, VariableName As String)
        Dim des As Simple3Des = New Simple3Des(Password)
        Dim cipherText As String = des.EncryptData(PlainText)

        Select Case VariableName
            Case "MailServerPassword"
                MailServerPassword = cipherText
            Case "FTPPassword"
                FTPPassword = cipherText
            Case "ExcelPassword"
                ExcelPassword = cipherText
            Case "DatabaseLoginPassword"
                DatabaseLoginPassword = cipherText
            Case "DatabaseLoginUserName"
                DatabaseLoginUsername = cipherText
            Case "PDFPassword"
                PDFEncryptedPassword = cipherText
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Same encryption as PasswordEncoding, but the result is returned instead of stored.
    ''' </summary>
    Private Function EncodeValue(PlainText As String, Password As String) As String
        Dim des As Simple3Des = New Simple3Des(Password)
        Dim cipherText As String = des.EncryptData(PlainText)
        EncodeValue = cipherText
    End Function

End Class
