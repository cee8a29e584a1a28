' Draws and maintains the table-linking canvas of the main form, and resets its workspace. On each
' paint of PanelLinking, every link of every source table in the active view becomes a four-point
' path between the field controls of its two tables. That path is stored back on the link and
' stroked in a colour set by the link's type, or in blue if it is the selected link. RePaintLinks
' then copies each table panel's position and size into its VdmTable, AddVoVJob records a view as
' a VoV job with its column names, and FillWorkspace empties the form state. Option Compare Text
' makes string tests here, such as the VoVOption check and the panel-name check, ignore case.
Option Compare Text

Imports DevExpress.XtraEditors
Imports System.Drawing.Drawing2D

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "DECLARATIONS"

#Region "Controls"

#End Region

#Region "Private"


    ''' <summary>
    ''' Field controls at the two ends of the link being drawn. The paint handler clears both before
    ''' each link, so a link whose table is missing leaves them Nothing and is skipped.
    ''' </summary>
    Dim SourceControl As Control
    Dim TargetControl As Control


    ''' <summary>
    ''' Table shown in PropertyGridTable after every repaint of the links.
    ''' </summary>
    Dim FromTable As VDMTable
    ''' <summary>
    ''' Selected link. A link whose freshly built path is this link's Path is drawn thicker and in
    ''' blue instead of its type colour.
    ''' </summary>
    Dim LinkUI As VDMTableLink
    ''' <summary>
    ''' FillWorkspace empties both file names when the workspace is reset.
    ''' </summary>
    Dim viewFileName As String
    Dim VoVfileName As String
    ''' <summary>
    ''' Both lists must already exist before FillWorkspace runs, since it calls Clear on them.
    ''' </summary>
    Dim lstChecked As ArrayList
    Dim lstCheckedObjects As ArrayList

    ''' <summary>
    ''' Finds each child of PanelLinking by control name in the active view. When a table matches,
    ''' it copies the control's Top, Left, Width and Height into it, so the model follows moved or
    ''' resized panels; children with no match are left alone.
    ''' </summary>
    Private Sub RePaintLinks()

        For y = 0 To PanelLinking.Controls.Count - 1
            Dim table As VDMTable
            table = ReturnTable(ActiveDocument.View, PanelLinking.Controls(y).Name)
            If Not table Is Nothing Then
                table.Top = PanelLinking.Controls(y).Top
                table.Left = PanelLinking.Controls(y).Left
                table.Width = PanelLinking.Controls(y).Width
                table.Height = PanelLinking.Controls(y).Height
            End If
        Next

        PropertyGridTable.SelectedObject = FromTable


        PropertyGridTable.Refresh()

    End Sub


    Private Sub PanelLinking_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelLinking.Paint

        Dim ChildPoint As Point
        Dim ParentPoint As Point

        ' Any exception while building or drawing paths is swallowed, which also skips the
        ' remaining links and the RePaintLinks call for that paint.
        Try

            e.Graphics.SmoothingMode = SmoothingMode.HighQuality
            Dim previousChildBorder As Pen
            For x = 0 To ActiveDocument.View.VDMSourceTables.Count - 1
                For Each UIlink In ActiveDocument.View.VDMSourceTables(x).Links


                    ' Default pen. Each drawing branch disposes and replaces it, and it is
                    ' disposed again at the end of the iteration, so one pen lives per link.
                    previousChildBorder = New Pen(Brushes.Black, 5 * pixel)



                    SourceControl = Nothing
                    TargetControl = Nothing
                    ' Field controls are looked up by field name in the child at index 3 of each
                    ' table panel. Both tables must be on the panel.
                    If PanelLinking.Controls.ContainsKey(UIlink.SourceTable) AndAlso PanelLinking.Controls.ContainsKey(UIlink.DestinationTable) Then
                        SourceControl = PanelLinking.Controls(UIlink.SourceTable).Controls(3).Controls(UIlink.SourceField)
                        TargetControl = PanelLinking.Controls(UIlink.DestinationTable).Controls(3).Controls(UIlink.DestinationField)
                    End If

                    If Not SourceControl Is Nothing And Not TargetControl Is Nothing Then
                        SourceControl.BackColor = Color.LightSteelBlue
                        TargetControl.BackColor = Color.LightSteelBlue
                        ChildPoint = SourceControl.Parent.Parent.Location
                        ParentPoint = TargetControl.Parent.Parent.Location



                        ' Anchor Y is the table's top plus the field's offset plus the height
                        ' above the field container, plus 3 * pixel. It is then clamped to between
                        ' 20 * pixel below the table's top and 15 * pixel above its bottom, so it
                        ' stays on the table panel.
                        ChildPoint.Y = ChildPoint.Y + SourceControl.Location.Y + (SourceControl.Parent.Parent.Height - SourceControl.Parent.Height) + 3 * pixel
                        ParentPoint.Y = ParentPoint.Y + TargetControl.Location.Y + (TargetControl.Parent.Parent.Height - TargetControl.Parent.Height) + 3 * pixel

                        If ChildPoint.Y < SourceControl.Parent.Parent.Location.Y + 20 * pixel Then
                            ChildPoint.Y = SourceControl.Parent.Parent.Location.Y + 20 * pixel
                        ElseIf ChildPoint.Y > SourceControl.Parent.Parent.Location.Y + SourceControl.Parent.Parent.Height - 15 * pixel Then
                            ChildPoint.Y = (SourceControl.Parent.Parent.Location.Y + SourceControl.Parent.Parent.Height - 15 * pixel)
                        End If
                        If ParentPoint.Y < TargetControl.Parent.Parent.Location.Y + 20 * pixel Then
                            ParentPoint.Y = TargetControl.Parent.Parent.Location.Y + 20 * pixel
                        ElseIf ParentPoint.Y > TargetControl.Parent.Parent.Location.Y + TargetControl.Parent.Parent.Height - 15 * pixel Then
                            ParentPoint.Y = (TargetControl.Parent.Parent.Location.Y + TargetControl.Parent.Parent.Height - 15 * pixel)
                        End If

                        Dim pts As Point()
                        ' When the target table's left lies right of the source's, the path runs
                        ' from the source's right edge, 10 * ScaleScreen out, to 10 * ScaleScreen
                        ' left of the target, then to the target's left edge. Otherwise it mirrors
                        ' this. For example, source Right 200, target Left 400 and ScaleScreen 1
                        ' give X values 200, 210, 390, 400.
                        If ParentPoint.X > ChildPoint.X Then
                            Dim Temp As Point = ParentPoint

                            ParentPoint.X = TargetControl.Parent.Parent.Left - 10 * ScaleScreen
                            Dim Temp2 As Point = ChildPoint
                            Temp2.X = SourceControl.Parent.Parent.Right
                            ChildPoint.X = SourceControl.Parent.Parent.Right + 10 * ScaleScreen

                            pts = {Temp2, ChildPoint, ParentPoint, Temp}

                        Else
                            Dim Temp As Point = ChildPoint
                            Dim Temp2 As Point = ParentPoint
                            Temp2.X = TargetControl.Parent.Parent.Right
                            ParentPoint.X = TargetControl.Parent.Parent.Right + 10 * ScaleScreen
                            ChildPoint.X = SourceControl.Parent.Parent.Left - 10 * ScaleScreen
                            pts = {Temp, ChildPoint, ParentPoint, Temp2}

                        End If

                        ' The link's previous path is disposed before the new one replaces it, so
                        ' each repaint rebuilds every path without keeping the old ones.
                        Dim graphicsPath As New GraphicsPath()
                        graphicsPath.AddLines(pts)
                        If UIlink.Path IsNot Nothing Then UIlink.Path.Dispose()
                        UIlink.Path = graphicsPath

                        ' The arrow cap sits at the path's end, which is always on the target
                        ' table.
                        If Not LinkUI Is Nothing Then
                            If LinkUI.Path Is UIlink.Path Then
                                previousChildBorder.Dispose()
                                previousChildBorder = New Pen(Brushes.Blue, 6 * pixel)

                                previousChildBorder.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                                previousChildBorder.LineJoin = Drawing2D.LineJoin.Round
                                e.Graphics.DrawPath(previousChildBorder, LinkUI.Path)
                            Else
                                previousChildBorder.Dispose()
                                ' Type picks the colour: = black, < orange, > dark slate gray, <>
                                ' green, <= purple, and any other value, including >=, black.
                                Select Case UIlink.Type
                                    Case "=" : previousChildBorder = New Pen(Brushes.Black, 5 * pixel)
                                    Case "<" : previousChildBorder = New Pen(Brushes.Orange, 5 * pixel)
                                    Case ">" : previousChildBorder = New Pen(Brushes.DarkSlateGray, 5 * pixel)
                                    Case "<>" : previousChildBorder = New Pen(Brushes.Green, 5 * pixel)
                                    Case "<="
                                        previousChildBorder = New Pen(Brushes.Purple, 5 * pixel)
                                    Case Else : previousChildBorder = New Pen(Brushes.Black, 5 * pixel)

                                End Select
                                previousChildBorder.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                                previousChildBorder.LineJoin = Drawing2D.LineJoin.Round
                                e.Graphics.DrawPath(previousChildBorder, UIlink.Path)

                            End If
                        Else

                            ' With no link selected, every link gets its type colour.
                            previousChildBorder.Dispose()
                            Select Case UIlink.Type
                                Case "=" : previousChildBorder = New Pen(Brushes.Black, 5 * pixel)
                                Case "<" : previousChildBorder = New Pen(Brushes.Orange, 5 * pixel)
                                Case ">" : previousChildBorder = New Pen(Brushes.DarkSlateGray, 5 * pixel)
                                Case "<>" : previousChildBorder = New Pen(Brushes.Green, 5 * pixel)
                                Case "<="
                                    previousChildBorder = New Pen(Brushes.Purple, 5 * pixel)
                                Case Else : previousChildBorder = New Pen(Brushes.Black, 5 * pixel)

                            End Select
                            previousChildBorder.SetLineCap(Drawing2D.LineCap.NoAnchor, Drawing2D.LineCap.ArrowAnchor, Drawing2D.DashCap.Flat)
                            previousChildBorder.LineJoin = Drawing2D.LineJoin.Round
                            e.Graphics.DrawPath(previousChildBorder, UIlink.Path)
                        End If
                    End If
                    previousChildBorder.Dispose()

                Next
            Next

            ' Runs after all links are drawn, so the model tables take the panel positions used
            ' for this paint.
            RePaintLinks()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PanelLinking_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            ' Every drag over the panel is accepted as a move, whatever data it carries.
            e.Effect = DragDropEffects.Move
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Column names are the view's file name without extension followed by a column name. For
    ''' example, ViewName Sales.vdm with GroupBy entry Orders.Region gives SalesRegion.
    ''' </summary>
    Private Sub AddVoVJob(_view As ViewInfo)
        Try
            ' Only in dataset mode are the view's own GroupBy and Summary entries added, using the
            ' text after their last dot and with no duplicate check.
            If View.VoVOption = "dataset" Then
                For y = 0 To _view.GroupBy.Count - 1
                    Dim S = _view.GroupBy(y).Split(".")
                    View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & S(S.Count - 1))
                Next
                For y = 0 To _view.Summary.Count - 1
                    Dim S = _view.Summary(y).Split(".")
                    View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & S(S.Count - 1))
                Next

            End If
            Dim GroupString As String = CreateGroupStatement()
            ' VDMGroupBy aliases are copied into _view.GroupBy only when the view had no GroupBy
            ' entries of its own, but their column names are added either way.
            Dim Exists As Boolean = True
            If _view.GroupBy.Count > 0 Then
                Exists = False
            End If
            For z As Integer = 0 To VDMGroupBy.Count - 1
                ' Each value is split on " as ", ignoring case. Two parts take the alias at index
                ' 1 (Region as R gives R), three parts take index 2, and any other count adds
                ' nothing. Names already in VoVColumnOrder are not added again.
                Dim G = Split(VDMGroupBy(z).Value, " as ", , CompareMethod.Text)
                Select Case G.Count
                    Case 2
                        If Not View.VoVColumnOrder.Contains(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & G(1)) Then View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & G(1))
                        If Exists Then _view.GroupBy.Add(G(1))
                    Case 3
                        If Not View.VoVColumnOrder.Contains(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & G(2)) Then
                            View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & G(2))
                        End If
                        If Exists Then _view.GroupBy.Add(G(2))
                End Select
            Next

            Dim GroupSelect As String = CreateSummaryStatement()
            ' Summary columns use ReturnedName when set, and otherwise the upper-cased function
            ' around the value. For example, sum over Amount in Sales.vdm gives SalesSUM(Amount).
            ' These are appended with no duplicate check.
            For i = 0 To VDMSummarise.Count - 1
                If VDMSummarise(i).ReturnedName = "" Then
                    View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & VDMSummarise(i).SelectedFunction.ToUpper & "(" & VDMSummarise(i).Value & ")")
                Else
                    View.VoVColumnOrder.Add(IO.Path.GetFileNameWithoutExtension(_view.ViewName) & VDMSummarise(i).ReturnedName)
                End If
            Next

            ' The job is added only if every step above succeeded. On failure the message is
            ' shown, but column names already appended stay in VoVColumnOrder.
            View.VoVJobs.Add(_view)
        Catch ex As Exception
            Dim myStringResult = XtraMessageBox.Show("Failure to Add To VoV with Original View. Please save view from scratch and resave VoVs", "Developer Error")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the form to an empty workspace. It clears file names, checked lists and drag state,
    ''' installs a new ViewInfo whose VoVSettings goes into PropertyGridVoV, and sets the next table
    ''' offset to 25 * ScaleScreen.
    ''' </summary>
    Private Sub FillWorkspace()
        iSaveAs.Enabled = False
        BlnDocumentLoaded = False
        OpenFileDialogVDMView.FileName = ""
        OpenFileDialogVoV.FileName = ""
        VoVfileName = ""
        viewFileName = ""
        Me.Text = "BRATAREX 64Bit"
        lstChecked.Clear()
        lstCheckedObjects.Clear()
        FlgDragging = False
        View = New ViewInfo


        PropertyGridVoV.SelectedObject = View.VoVSettings
        PropertyGridView.SelectedObject = Nothing
        NextTableOffset = 25 * ScaleScreen

        ' Removing panels while enumerating PanelVoVs.Controls shifts later panels down, so one
        ' pass can step over some. The sweep therefore runs six times, keeping the PanelVoVsbar
        ' panel.
        For X = 0 To 5
            For Each C As Control In PanelVoVs.Controls
                If TypeOf C Is PanelControl And C.Name <> "PanelVoVsbar" Then
                    PanelVoVs.Controls.Remove(C)
                    C.Dispose()
                End If
            Next
        Next
        PanelVoVs.Invalidate()

    End Sub
#End Region
#End Region

End Class
End Namespace
