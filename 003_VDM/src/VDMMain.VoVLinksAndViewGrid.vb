' Draws the lines that join fields of tables placed on PanelVoVs, and rebuilds a view when its
' type is changed in the property grid. Links live in CurrentVoVBuilder.VDMSourceTables; the Paint
' handler turns each link into a GraphicsPath stored on the link, colours it by join type and
' highlights both end fields, while the clear button removes those highlights and empties the link
' and table lists. A type change is split over two grid events: CellValueChanging records the job
' and its panel control and raises ClearVoVLinks, then CellValueChanged clears all links, disposes
' the old control and recreates it with CreateVoVView. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case on link types and the view name
' checks.
Option Compare Text

Imports System.Drawing.Drawing2D
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.AIIntegration
Imports System.Web
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports System.Drawing.Printing
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Controls

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set by CellValueChanging when a view type changes and read by CellValueChanged, which
    ''' rebuilds the view and resets it; every CellValueChanging call first sets it to False so an
    ''' old True does not carry over.
    ''' </summary>
    Dim ClearVoVLinks As Boolean
    ''' <summary>
    ''' The job whose view type was changed; CellValueChanged passes it to CreateVoVView to rebuild
    ''' its panel.
    ''' </summary>
    Dim ReopenVoV As ViewInfo
    ''' <summary>
    ''' The panel control of ReopenVoV, found by view name, which CellValueChanged removes and
    ''' disposes before the rebuild.
    ''' </summary>
    Dim ReopenVoVControl As System.Windows.Forms.Control

    Private Sub BtnClearVoVLinks_Click(sender As Object, e As EventArgs) Handles BtnClearVoVLinks.Click

        ' Acts only while the progress bar is hidden; otherwise a click, including one made by
        ' PerformClick, does nothing and ChangesMade is not called.
        If ProgressBar1.Visibility = BarItemVisibility.Never Then
            Try
                For i As Integer = 0 To CurrentVoVBuilder.VDMSourceTables.Count - 1
                    For j As Integer = 0 To CurrentVoVBuilder.VDMSourceTables(i).Links.Count - 1
                        ' Controls(1) of a table control holds its field controls, keyed by field
                        ' name. A field whose control is missing is skipped.
                        Dim SourceControl As System.Windows.Forms.Control = FindFieldControl(CurrentVoVBuilder.VDMSourceTables(i).Links(j).SourceTable, CurrentVoVBuilder.VDMSourceTables(i).Links(j).SourceField)
                        ' Transparent undoes the LightSteelBlue highlight that the Paint handler
                        ' puts on both ends of every drawn link.
                        If SourceControl IsNot Nothing Then SourceControl.BackColor = System.Drawing.Color.Transparent
                        Dim DestinationControl As System.Windows.Forms.Control = FindFieldControl(CurrentVoVBuilder.VDMSourceTables(i).Links(j).DestinationTable, CurrentVoVBuilder.VDMSourceTables(i).Links(j).DestinationField)
                        If DestinationControl IsNot Nothing Then DestinationControl.BackColor = System.Drawing.Color.Transparent
                    Next
                    CurrentVoVBuilder.VDMSourceTables(i).Links.Clear()
                Next

                ' ReportTables is cleared along with the source tables, and Invalidate repaints
                ' the panel with no links left to draw. An exception part way through is
                ' swallowed, leaving whatever was already cleared, and ChangesMade still runs.
                CurrentVoVBuilder.VDMSourceTables.Clear()
                CurrentVoVBuilder.ReportTables.Clear()
                PanelVoVs.Invalidate()
            Catch ex As Exception

            End Try

            ChangesMade()

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when no table control has TableName; the keyed lookup of the field also
    ''' yields Nothing when the table lacks that field. The table control must have at least two
    ''' child controls.
    ''' </summary>
    Private Function FindFieldControl(TableName As String, FieldName As String) As System.Windows.Forms.Control
        Dim TableControl As System.Windows.Forms.Control = Me.PanelVoVs.Controls(TableName)
        If TableControl Is Nothing Then Return Nothing
        Return TableControl.Controls(1).Controls(FieldName)
    End Function

    Private Sub PanelVoVs_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles PanelVoVs.Paint

        'establish graphics rendering with the use of smooth drawing for line
        Try
            e.Graphics.SmoothingMode = SmoothingMode.HighQuality

            'for every field selected in the right window area panel dataview table, draw a link line(s)
            Dim intTable As Integer

            For intTable = 0 To CurrentVoVBuilder.VDMSourceTables.Count - 1


                'for every table relation with unique destination/join field loop thru and establish needed link relation between unique selection field(s) and unique destination/join field for the view table in current view
                For Each Link In CurrentVoVBuilder.VDMSourceTables(intTable).Links

                    ' A new black pen per link is the default for any type the Select Case does
                    ' not list; it and any replacement pen are disposed at the end of each pass.
                    Dim myPen As Pen = New Pen(Brushes.Black, 5)
                    Dim DefaultPen As Pen = myPen
                    StartControl = FindFieldControl(Link.SourceTable, Link.SourceField)
                    EndControl = FindFieldControl(Link.DestinationTable, Link.DestinationField)

                    ' When either field control cannot be found nothing is drawn and Link.Path
                    ' keeps its previous value.
                    If StartControl IsNot Nothing And EndControl IsNot Nothing Then

                        StartControl.BackColor = System.Drawing.Color.LightSteelBlue
                        EndControl.BackColor = System.Drawing.Color.LightSteelBlue

                        ' Get the location of each item's table
                        Dim startPoint As Point = StartControl.Parent.Parent.Location
                        Dim endPoint As Point = EndControl.Parent.Parent.Location

                        ' The field's Y inside its list is shifted by the height difference
                        ' between table and list, taking the list as sitting at the bottom of the
                        ' table, plus 3. Example: table at Y 50, height 200, list height 170,
                        ' field at Y 40 gives 50 + 40 + 30 + 3 = 123.
                        startPoint.Y = startPoint.Y + StartControl.Location.Y + (StartControl.Parent.Parent.Height - StartControl.Parent.Height) + 3
                        endPoint.Y = endPoint.Y + EndControl.Location.Y + (EndControl.Parent.Parent.Height - EndControl.Parent.Height) + 3

                        ' The end points are held between 20 below the table's top and
                        ' ParameterLibraryDeleteMenuImageIndex above its bottom, so a field
                        ' positioned outside the table's visible area still links to the table
                        ' edge. In the example above, a field at Y -60 gives 23 and is raised to
                        ' 70.
                        If startPoint.Y < StartControl.Parent.Parent.Location.Y + 20 Then
                            startPoint.Y = StartControl.Parent.Parent.Location.Y + 20
                        ElseIf startPoint.Y > StartControl.Parent.Parent.Location.Y + StartControl.Parent.Parent.Height - ParameterLibraryDeleteMenuImageIndex Then
                            startPoint.Y = StartControl.Parent.Parent.Location.Y + StartControl.Parent.Parent.Height - ParameterLibraryDeleteMenuImageIndex
                        End If

                        If endPoint.Y < EndControl.Parent.Parent.Location.Y + 20 Then
                            endPoint.Y = EndControl.Parent.Parent.Location.Y + 20
                        ElseIf endPoint.Y > EndControl.Parent.Parent.Location.Y + EndControl.Parent.Parent.Height - ParameterLibraryDeleteMenuImageIndex Then
                            endPoint.Y = EndControl.Parent.Parent.Location.Y + EndControl.Parent.Parent.Height - ParameterLibraryDeleteMenuImageIndex
                        End If

                        Dim pLeft As Point
                        Dim pRight As Point
                        Dim points() As Point

                        ' X still holds each table's left edge here. When the end table lies
                        ' further right, the line leaves the start table's right edge, steps 10 px
                        ' out, crosses to 10 px before the end table and ends on its left edge;
                        ' start at X 100 with Right 250 and end at X 400 gives (250,ys), (260,ys),
                        ' (390,ye), (400,ye).
                        If endPoint.X > startPoint.X Then
                            pLeft = endPoint
                            endPoint.X = EndControl.Parent.Parent.Left - 10
                            pRight = startPoint
                            pRight.X = StartControl.Parent.Parent.Right
                            startPoint.X = StartControl.Parent.Parent.Right + 10
                            points = {pRight, startPoint, endPoint, pLeft}

                        Else
                            ' Otherwise the line leaves the start table's left edge, steps 10 px
                            ' left, crosses to 10 px right of the end table and ends on its right
                            ' edge, so in both branches the points run from start table to end
                            ' table.
                            pLeft = startPoint
                            pRight = endPoint
                            pRight.X = EndControl.Parent.Parent.Right
                            endPoint.X = EndControl.Parent.Parent.Right + 10
                            startPoint.X = StartControl.Parent.Parent.Left - 10
                            points = {pLeft, startPoint, endPoint, pRight}
                        End If

                        ' Create a graphics path for the link
                        Dim path As New GraphicsPath()
                        path.AddLines(points)
                        ' The previous path is disposed before being replaced, so each link holds
                        ' one GraphicsPath, rebuilt on every paint; the stored path is what
                        ' SelectedLink is compared against.
                        If Link.Path IsNot Nothing Then Link.Path.Dispose()
                        Link.Path = path

                        If Not SelectedLink Is Nothing Then
                            ' Since Link.Path was just replaced, this identity test holds only
                            ' when SelectedLink is this same link object. The selected link is
                            ' drawn blue and one pixel wider, whatever its type.
                            If SelectedLink.Path Is Link.Path Then
                                myPen = New Pen(Brushes.Blue, 6)
                                DrawLinkPathWithArrow(e.Graphics, SelectedLink.Path, points, myPen)
                            Else
                                ' Join types map to colours, with Right taken from
                                ' LinkingJoinColor; an unlisted type keeps the default black pen.
                                Select Case Link.Type
                                    Case "Equal"
                                        myPen = New Pen(Brushes.Black, 5)
                                    Case "Left"
                                        myPen = New Pen(Brushes.Orange, 5)
                                    Case "Right"
                                        myPen = New Pen(LinkingJoinColor("Right"), 5)
                                    Case "Implicit"
                                        myPen = New Pen(Brushes.Green, 5)
                                    Case "Full"
                                        myPen = New Pen(Brushes.Purple, 5)
                                End Select
                                DrawLinkPathWithArrow(e.Graphics, Link.Path, points, myPen)
                            End If

                        Else
                            Select Case Link.Type
                                Case "Equal"
                                    myPen = New Pen(Brushes.Black, 5)
                                Case "Left"
                                    myPen = New Pen(Brushes.Orange, 5)
                                Case "Right"
                                    myPen = New Pen(LinkingJoinColor("Right"), 5)
                                Case "Implicit"
                                    myPen = New Pen(Brushes.Green, 5)
                                Case "Full"
                                    myPen = New Pen(Brushes.Purple, 5)
                            End Select
                            DrawLinkPathWithArrow(e.Graphics, Link.Path, points, myPen)
                        End If

                    End If
                    If myPen IsNot DefaultPen Then myPen.Dispose()
                    DefaultPen.Dispose()

                Next

            Next
            ' Runs after all links are drawn on every repaint, even with no links, but is skipped
            ' when an exception leaves the loop.
            UpdateTableLocations(True, False)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fires before the new value is committed and prepares the rebuild that CellValueChanged
    ''' carries out. The row is not checked: any new value of Summary, Details or DetailsAndSummary
    ''' that differs from the current Type starts it. If the grid holds some other object the cast
    ''' fails, the exception is swallowed and the flag stays False.
    ''' </summary>
    Private Sub PropertyGridView_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridView.CellValueChanging

        Try

            ClearVoVLinks = False

            Dim VoVView As VoVViewInfo = DirectCast(PropertyGridView.SelectedObject, VoVViewInfo)

            ' Check if the view type is changed to another view type
            If VoVView.Type <> e.Value AndAlso (e.Value = "Summary" Or e.Value = "Details" Or e.Value = "DetailsAndSummary") Then

                ' Handle the view type change logic here
                For intView = 0 To CurrentVoVBuilder.VoVJobs.Count - 1
                    If VoVView.ViewName = CurrentVoVBuilder.VoVJobs(intView).ViewName Then
                        ReopenVoV = CurrentVoVBuilder.VoVJobs(intView)
                        ' The new type is written onto the job's settings, and the grid is pointed
                        ' at that settings object so the edit continues against it.
                        ReopenVoV.VoVViewSettings.Type = e.Value
                        ReopenVoVControl = Me.PanelVoVs.Controls(ReopenVoV.ViewName)
                        PropertyGridView.SelectedObject = ReopenVoV.VoVViewSettings
                        Exit For
                    End If
                Next

                ' CellValueChanged checks this flag; Invalidate repaints the links straight away.
                ClearVoVLinks = True
                Me.PanelVoVs.Invalidate()

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub PropertyGridView_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridView.CellValueChanged

        Try
            If e.Row.Name = "rowViewPath" Then

                'update the view name
                Dim VoVView As VoVViewInfo = DirectCast(PropertyGridView.SelectedObject, VoVViewInfo)

                For intView = 0 To CurrentVoVBuilder.VoVJobs.Count - 1
                    ' Must compare against the old name before it is overwritten below. The grid
                    ' object, the job and its panel all get the new path as their name.
                    If VoVView.ViewName = CurrentVoVBuilder.VoVJobs(intView).ViewName Then

                        ' The panel control is renamed first because it is still found by the old
                        ' name; later lookups by view name, such as the one in CellValueChanging,
                        ' then find it under the new path.
                        If Me.PanelVoVs.Controls(VoVView.ViewName) IsNot Nothing Then Me.PanelVoVs.Controls(VoVView.ViewName).Name = VoVView.ViewPath
                        VoVView.ViewName = VoVView.ViewPath
                        CurrentVoVBuilder.VoVJobs(intView).ViewName = VoVView.ViewPath
                        Exit For

                    End If
                Next

            End If

            ' Follows a type change recorded by CellValueChanging. Links are cleared through the
            ' button handler, which does nothing while the progress bar shows; then the old
            ' control is removed and disposed before CreateVoVView builds a new one from
            ' ReopenVoV.
            If ClearVoVLinks Then
                'delete all links
                Me.BtnClearVoVLinks.PerformClick()
                'remove view control
                Me.PanelVoVs.Controls.Remove(ReopenVoVControl)
                ReopenVoVControl.Dispose()
                'reopen view control
                ReopenVoVControl = Nothing
                CreateVoVView(ReopenVoV)
                ' Resetting the flag stops the next unrelated cell change from rebuilding the view
                ' again.
                ClearVoVLinks = False

                ReopenVoVControl = Nothing
            End If
            ' Called on every committed cell change, whichever row it was; unlike the other
            ' handlers here, errors are shown in a message box rather than swallowed.
            ChangesMade()
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
