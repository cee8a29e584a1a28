' Handles the link-editing panel of the SQL designer: hit-testing the join lines between source
' tables, selecting links, and drawing small connector glyphs. Mouse handlers walk every link of
' every table in the active model's view. They test each link's path against the pointer and then
' either show the link in PropertyGridLink or open a context menu built on the spot. The private
' fields carry the chosen link, and its table, from these handlers to the menu-item handlers. The
' paint routines scale fixed coordinates by GraphWidth and GraphHeight, so each glyph grows with
' those factors.
Imports InterSystems.Data.IRISClient
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.Marshal
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraLayout
Imports DevExpress.Utils
Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Holds the Type of the link last selected by a left click; it is written only on a hit.
    ''' </summary>
    Private CBoxTypeLink As String
    ''' <summary>
    ''' TableSelect and LinkDeleteSelect are both set on a right-click hit, just before the menu
    ''' whose item calls EliminarLink2Click is shown.
    ''' </summary>
    Private TableSelect As VDMTable
    Private LinkDeleteSelect As VDMTableLink
    ''' <summary>
    ''' The link chosen by the last left click or double click; a left click that misses every link
    ''' leaves it as Nothing.
    ''' </summary>
    Private NameLinkSelect As VDMTableLink

    Private Sub PanelLinking_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelLinking.MouseClick
        Try
            '--- Objects
            Using outlinePen As Pen = New Pen(Brushes.Black, 5)
            '------------------------
            '--- Variables
            Dim TableIndex As Integer = 0
            ' Lets the outer table loop stop after a hit, because Exit For inside the For Each
            ' only leaves the link loop.
            Dim LinkFound As Boolean = False
            '------------------------
            Select Case e.Button
                Case MouseButtons.Left
                    '--- Reseteamos el objeto seleccionado
                    For i = 0 To Utilities.ActiveModel.View.VDMSourceTables.Count - 1
                        For Each NomLink As VDMTableLink In Utilities.ActiveModel.View.VDMSourceTables(i).Links
                            ' MousePosition is in screen coordinates, so it is converted to
                            ' PanelLinking's client space before testing. The 5-pixel pen widens
                            ' the stroke, so clicks about 2.5 pixels off the line still count.
                            If NomLink.Path.IsOutlineVisible(PanelLinking.PointToClient(MousePosition), outlinePen) Then
                                NameLinkSelect = NomLink
                                CBoxTypeLink = NomLink.Type
                                PanelLinking.Invalidate()
                                PropertyGridLink.SelectedObject = NameLinkSelect
                                PropertyGridLink.Refresh()
                                LinkFound = True
                                Exit For
                            Else
                                '--- Para que la propiedad seleccionada quede transparente
                                NameLinkSelect = Nothing
                                ' Every miss clears the selection and the grid, even one that
                                ' comes before a later hit. The result is correct only because the
                                ' loops stop at the first hit: the grid ends showing that link, or
                                ' nothing if no link was hit.
                                PropertyGridLink.SelectedObject = NameLinkSelect
                                PropertyGridLink.Refresh()
                                '------------------------------------------------------------------
                                PanelLinking.Invalidate()
                            End If
                        Next
                        ' Stops scanning further tables once a link has been selected.
                        If LinkFound Then Exit For
                    Next
                Case MouseButtons.Right
                    For i = 0 To Utilities.ActiveModel.View.VDMSourceTables.Count - 1
                        For Each NomLink As VDMTableLink In Utilities.ActiveModel.View.VDMSourceTables(i).Links
                            If (NomLink.Path.IsOutlineVisible(PanelLinking.PointToClient(MousePosition), outlinePen)) Then
                                Dim CtmenuLink As New ContextMenuStrip
                                ' BeginInvoke posts Dispose to the message queue, so the menu is
                                ' disposed after its Closed event returns rather than inside it.
                                ' Each click builds a fresh menu that frees itself this way.
                                AddHandler CtmenuLink.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf CtmenuLink.Dispose))
                                TableSelect = Utilities.ActiveModel.View.VDMSourceTables(i)
                                LinkDeleteSelect = NomLink
                                CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(381120), Nothing, AddressOf EliminarLink2Click)
                                Dim pt As System.Drawing.Point
                                ' Uses the form's own PointToClient, not the panel's, because
                                ' Show(Me, x, y) expects coordinates relative to the form.
                                pt = PointToClient(MousePosition)
                                CtmenuLink.Show(Me, pt.X, pt.Y)
                                ' Leaves only the current table's link loop; the outer loop still
                                ' checks the remaining tables.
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
    ''' Opens a menu of join choices for the link under the pointer; the right, left and both items
    ''' are added without a separator.
    ''' </summary>
    Private Sub PanelLinking_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PanelLinking.MouseDoubleClick
        Try
            '--- Objects
            Using outlinePen As Pen = New Pen(Brushes.Black, 5)
            '------------------------
            '--- Variables
            Dim TableIndex As Integer = 0
            '------------------------
            For i = 0 To Utilities.ActiveModel.View.VDMSourceTables.Count - 1
                For Each NomLink As VDMTableLink In Utilities.ActiveModel.View.VDMSourceTables(i).Links
                    ' There is no Exit For here, so every link under the pointer opens its own
                    ' menu, and NameLinkSelect ends on the last one matched.
                    If NomLink.Path.IsOutlineVisible(PanelLinking.PointToClient(MousePosition), outlinePen) Then
                        NameLinkSelect = NomLink
                        Dim CtmenuLink As New ContextMenuStrip
                        AddHandler CtmenuLink.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf CtmenuLink.Dispose))
                        ' NameLinkSelect is set before these items are added, so it names the link
                        ' the menu was opened on when a handler runs.
                        CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(373704), Nothing, AddressOf InwardLeftClick)
                        CtmenuLink.Items.Add(New ToolStripSeparator)
                        CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(373745), Nothing, AddressOf OuterLeftClick)
                        CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(19342), Nothing, AddressOf RightAllClick)
                        CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(19362), Nothing, AddressOf LeftClick)
                        CtmenuLink.Items.Add(LabelTraslations.GetLabelValue(19371), Nothing, AddressOf bothClick)
                        Dim pt As System.Drawing.Point
                        pt = PointToClient(MousePosition)
                        CtmenuLink.Show(Me, pt.X, pt.Y)
                    End If
                Next
            Next
            End Using
        Catch ex As Exception
            ' Logs the failure with the active view's name, the exception message and the selected
            ' connection; nothing is shown to the user.
            Eco_InsertarLog(Utilities.StrConnBD, Utilities.ActiveModel.View.ViewName, (LabelTraslations.GetLabelValue(381143) + ex.Message), False, "", LabelTraslations.GetLabelValue(1749), 3140, (Utilities.ConexionML.ReturnConnection(Utilities.ConexionML.SelectedConnection)))
        End Try
    End Sub

    ''' <summary>
    ''' Draws a right-pointing chevron. With GraphWidth and GraphHeight both 1, arms from (6,4) and
    ''' (6,20) meet at (16,12) with a 2-pixel pen; at 2, every coordinate and the pen width double.
    ''' Like the other paint routines here, it has no Handles clause and runs only once attached
    ''' with AddHandler.
    ''' </summary>
    Private Sub PanelLinking_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        Dim LineC As Pen = New Pen(Brushes.Black, 2 * GraphHeight)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        '----- Lista izquierda                                (longitud , aumento de izq. a arriba
        e.Graphics.DrawLine(LineC, New Point(16 * GraphWidth, 12 * GraphHeight), New Point(6 * GraphWidth, 4 * GraphHeight))
        '---------- Lista izquierda
        e.Graphics.DrawLine(LineC, New Point(16 * GraphWidth, 12 * GraphHeight), New Point(6 * GraphWidth, 20 * GraphHeight))
        ' A new pen is created on every paint, so it is released each time.
        LineC.Dispose()
    End Sub

    ''' <summary>
    ''' Same right-pointing head, but the apex is at (16,10) with shorter arms.
    ''' </summary>
    Private Sub PanelLinking_Paint_left_outer(sender As Object, e As PaintEventArgs)
        Dim LineC As Pen = New Pen(Brushes.Black, 2 * GraphHeight)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(LineC, New Point(16 * GraphWidth, 10 * GraphHeight), New Point(10 * GraphWidth, 5 * GraphHeight))
        '---------- Lista izquierda
        e.Graphics.DrawLine(LineC, New Point(16 * GraphWidth, 10 * GraphHeight), New Point(10 * GraphWidth, 15 * GraphHeight))
        ' Adds a shaft from (4,10) to the apex, turning the chevron into a full arrow.
        e.Graphics.DrawLine(LineC, New Point(16 * GraphWidth, 10 * GraphHeight), New Point(4 * GraphWidth, 10 * GraphHeight))
        LineC.Dispose()
    End Sub

    ''' <summary>
    ''' Mirror of the single chevron: the apex at (6,12) points left, with arms reaching out to x =
    ''' 16.
    ''' </summary>
    Private Sub PanelLinking_Paint_right(sender As Object, e As PaintEventArgs)
        Dim LineC As Pen = New Pen(Brushes.Black, 2 * GraphHeight)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(LineC, New Point(6 * GraphWidth, 12 * GraphHeight), New Point(16 * GraphWidth, 4 * GraphHeight))
        e.Graphics.DrawLine(LineC, New Point(6 * GraphWidth, 12 * GraphHeight), New Point(16 * GraphWidth, 20 * GraphHeight))
        LineC.Dispose()
    End Sub

    ''' <summary>
    ''' Two right-pointing chevrons with apexes at x = 14 and x = 20, the second being the first
    ''' shifted 6 units right.
    ''' </summary>
    Private Sub PanelLinking_Paint_Two_conector_Right(sender As Object, e As PaintEventArgs)
        Dim LineC As Pen = New Pen(Brushes.Black, 2 * GraphHeight)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(LineC, New Point(14 * GraphWidth, 12 * GraphHeight), New Point(4 * GraphWidth, 4 * GraphHeight))
        '------------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(14 * GraphWidth, 12 * GraphHeight), New Point(4 * GraphWidth, 20 * GraphHeight))
        '----------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(20 * GraphWidth, 12 * GraphHeight), New Point(10 * GraphWidth, 4 * GraphHeight))
        '----------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(20 * GraphWidth, 12 * GraphHeight), New Point(10 * GraphWidth, 20 * GraphHeight))
        LineC.Dispose()
    End Sub

    ''' <summary>
    ''' Two left-pointing chevrons with apexes at x = 4 and x = 10, the same 6-unit offset mirrored.
    ''' </summary>
    Private Sub PanelLinking_Paint_Two_conector(sender As Object, e As PaintEventArgs)
        Dim LineC As Pen = New Pen(Brushes.Black, 2 * GraphHeight)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(LineC, New Point(10 * GraphWidth, 12 * GraphHeight), New Point(20 * GraphWidth, 4 * GraphHeight))
        '------------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(10 * GraphWidth, 12 * GraphHeight), New Point(20 * GraphWidth, 20 * GraphHeight))
        '----------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(4 * GraphWidth, 12 * GraphHeight), New Point(14 * GraphWidth, 4 * GraphHeight))
        '----------------------------------------------------------------------------------------------------------------------
        e.Graphics.DrawLine(LineC, New Point(4 * GraphWidth, 12 * GraphHeight), New Point(14 * GraphWidth, 20 * GraphHeight))
        LineC.Dispose()
    End Sub
End Class
End Namespace
