' Lays out the table panels on PanelLinking, keeps each VDMTable's stored bounds in step with its
' panel, and draws chevron glyphs for three buttons. Auto-arrange builds an undirected graph of
' the tables shown on the panel from the run view's table links. It splits that graph into
' connected groups by breadth-first search and places each group in columns by hop distance from
' its most-linked table. Each panel is nudged down past earlier placements, moved, and its bounds
' are copied into its VDMTable, with groups stacked top to bottom. Panels and tables are matched
' by control name equal to table alias.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Principal
Imports Microsoft.Win32
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports Newtonsoft.Json
Imports GlobalVars

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Draws one left-pointing chevron. Both strokes meet at (6,12) on a 24-unit-high design grid
    ''' and open out to x=16 at y=4 and y=20, with every coordinate and the pen width scaled by
    ''' widthscale and heightscale.
    ''' </summary>
    Private Sub RemoveButtonPaint(sender As Object, e As PaintEventArgs)
        Dim g As System.Drawing.Graphics = e.Graphics
        Using myblackPen As Pen = New Pen(Brushes.Black, 2 * heightscale)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawLine(myblackPen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 4 * heightscale))
        g.DrawLine(myblackPen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 20 * heightscale))
        End Using


    End Sub

    ''' <summary>
    ''' Draws two right-pointing chevrons 6 units apart, with tips at x=14 and x=20 on the row y=12
    ''' and arms reaching back to y=4 and y=20.
    ''' </summary>
    Private Sub AddAllButtonPaint(sender As Object, e As PaintEventArgs)
        Dim g As System.Drawing.Graphics = e.Graphics
        Using myblackPen As Pen = New Pen(Brushes.Black, 2 * heightscale)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawLine(myblackPen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 4 * heightscale))
        g.DrawLine(myblackPen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 20 * heightscale))
        g.DrawLine(myblackPen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 4 * heightscale))
        g.DrawLine(myblackPen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 20 * heightscale))
        End Using

    End Sub

    ''' <summary>
    ''' Mirror of the add-all glyph: two left-pointing chevrons with tips at x=4 and x=10.
    ''' </summary>
    Private Sub RemoveAllButtonPaint(sender As Object, e As PaintEventArgs)
        Dim g As System.Drawing.Graphics = e.Graphics
        Using myblackPen As Pen = New Pen(Brushes.Black, 2 * heightscale)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawLine(myblackPen, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 4 * heightscale))
        g.DrawLine(myblackPen, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 20 * heightscale))
        g.DrawLine(myblackPen, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 4 * heightscale))
        g.DrawLine(myblackPen, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 20 * heightscale))
        End Using

    End Sub

    ''' <summary>
    ''' Copies each panel control's position and size into the VDMTable whose alias equals the
    ''' control's name, skipping controls with no matching table. With normalizeForStorage, each
    ''' bound is divided by the control's DPI scale, so at scale 1.5 a Top of 300 is stored as 200;
    ''' otherwise raw pixels are stored. Does nothing if the panel is disposed or no view is loaded.
    ''' </summary>
    Public Sub UpdateTableLocations(Optional refreshPropertyGrid As Boolean = True, Optional normalizeForStorage As Boolean = False)
        If PanelLinking Is Nothing OrElse PanelLinking.IsDisposed OrElse RunInfo Is Nothing OrElse RunInfo.View Is Nothing Then
            Exit Sub
        End If

        For I As Integer = 0 To PanelLinking.Controls.Count - 1
            Dim panelTable As Control = PanelLinking.Controls(I)
            Dim vdmTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, panelTable.Name)

            If vdmTable IsNot Nothing Then
                If normalizeForStorage Then
                    vdmTable.Top = NormalizeLinkingBoundForStorage(panelTable.Top, panelTable)
                    vdmTable.Left = NormalizeLinkingBoundForStorage(panelTable.Left, panelTable)
                    vdmTable.Width = NormalizeLinkingBoundForStorage(panelTable.Width, panelTable)
                    vdmTable.Height = NormalizeLinkingBoundForStorage(panelTable.Height, panelTable)
                Else
                    vdmTable.Top = panelTable.Top
                    vdmTable.Left = panelTable.Left
                    vdmTable.Width = panelTable.Width
                    vdmTable.Height = panelTable.Height
                End If
            End If
        Next

        ' Rebinding SelectedObject before Refresh makes the grid show the bounds just written.
        If refreshPropertyGrid Then
            PropertyGridTable.SelectedObject = SelectedTable
            PropertyGridTable.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Divides by the current DPI scale and rounds with CInt, which rounds halves to even: 301 at
    ''' scale 1.5 gives 200.67 and is stored as 201. A zero or negative scale is treated as 1, so
    ''' the division never fails or flips sign.
    ''' </summary>
    Private Function NormalizeLinkingBoundForStorage(value As Integer, sourceControl As Control) As Integer
        Dim dpiScale As Single = CurrentDpiScale(sourceControl)
        If dpiScale <= 0 Then dpiScale = 1
        Return CInt(value / dpiScale)
    End Function

    Private Sub BtnAutoArrangeLinkingTables_Click(sender As Object, e As EventArgs)
        AutoArrangeLinkingTables(True)
    End Sub

    ''' <summary>
    ''' Lays every table panel out again from the link graph. markChanged decides whether
    ''' ChangesMade is called afterwards; the button click passes True.
    ''' </summary>
    Private Sub AutoArrangeLinkingTables(markChanged As Boolean)
        If PanelLinking Is Nothing OrElse RunInfo Is Nothing OrElse RunInfo.View Is Nothing OrElse PanelLinking.Controls.Count = 0 Then Exit Sub

        Dim graph As Dictionary(Of String, HashSet(Of String)) = BuildLinkingTableGraph()
        Dim components As List(Of List(Of String)) = ReturnLinkingTableComponents(graph)
        Dim startX As Integer = 15
        Dim gap As Size = LinkingTableGap()
        ' Columns are spaced by the widest panel, so no column overlaps the next whichever tables
        ' land in it.
        Dim maxTableWidth As Integer = PanelLinking.Controls.Cast(Of Control).Select(Function(control) control.Width).DefaultIfEmpty(DefaultLinkingTableSize().Width).Max()
        ' The first group starts 15 pixels from the top, the same margin used on the left.
        Dim currentY As Integer = startX
        ' Holds only the bounds placed during this run, so a panel is checked against tables
        ' already arranged, not against the old positions of tables still to be moved.
        Dim placedBounds As New Dictionary(Of String, Rectangle)(StringComparer.OrdinalIgnoreCase)

        ' Layout is suspended while many panels move and resumed in Finally, so a failure
        ' mid-arrange cannot leave layout switched off.
        PanelLinking.SuspendLayout()
        Try
            For Each component As List(Of String) In components
                Dim root As String = ReturnLinkingComponentRoot(component, graph)
                Dim levels As Dictionary(Of Integer, List(Of String)) = ReturnLinkingComponentLevels(root, component, graph)
                Dim maxLevelCount As Integer = 1
                Dim componentHeight As Integer

                For Each levelIndex As Integer In levels.Keys.OrderBy(Function(index) index)
                    ' Within a column, tables are stacked in alphabetical order, replacing the
                    ' search order the level was built in.
                    Dim levelAliases As List(Of String) = levels(levelIndex).OrderBy(Function(aliasName) aliasName).ToList()
                    maxLevelCount = Math.Max(maxLevelCount, levelAliases.Count)

                    For rowIndex As Integer = 0 To levelAliases.Count - 1
                        Dim tableAlias As String = levelAliases(rowIndex)
                        If PanelLinking.Controls.ContainsKey(tableAlias) Then
                            Dim panelTable As Control = PanelLinking.Controls(tableAlias)
                            ' The column comes from the level and the row from the position in it.
                            ' With a widest panel of 200, a gap width of 40 and level 2, X is 15 +
                            ' 2 * 240 = 495. Rows are spaced by this panel's own height, so taller
                            ' panels above can still overlap it, which the next call resolves.
                            Dim location As New Point(startX + levelIndex * (maxTableWidth + gap.Width), currentY + rowIndex * (panelTable.Height + gap.Height))
                            location = FindOpenLinkingArrangeLocation(tableAlias, panelTable.Size, location, placedBounds)
                            MoveLinkingTable(tableAlias, location)
                            placedBounds(tableAlias) = New Rectangle(location, panelTable.Size)
                        End If
                    Next
                Next

                ' The next group starts below this one by the tallest column's count of
                ' default-height rows plus gaps, and by at least one row. Panels taller than the
                ' default can reach past that, and the overlap check then pushes later panels
                ' down.
                componentHeight = maxLevelCount * (DefaultLinkingTableSize().Height + gap.Height)
                currentY += Math.Max(componentHeight, DefaultLinkingTableSize().Height + gap.Height)
            Next
        Finally
            PanelLinking.ResumeLayout(True)
        End Try

        ' Copies the final raw, unnormalized pixel bounds of every panel into the model. The
        ' property grid is refreshed once below rather than inside that call.
        UpdateTableLocations(False, False)
        PropertyGridTable.SelectedObject = SelectedTable
        PropertyGridTable.Refresh()
        PanelLinking.Invalidate()
        If markChanged Then ChangesMade()
    End Sub

    ''' <summary>
    ''' Builds an undirected adjacency map keyed by alias, ignoring case. Nodes are report tables
    ''' that have a panel, each added once; a link becomes an edge only when both ends are nodes,
    ''' and it is stored in both directions. The HashSet merges repeated links between the same
    ''' pair, so a set's size counts distinct linked tables, which later orders groups, roots and
    ''' levels.
    ''' </summary>
    Private Function BuildLinkingTableGraph() As Dictionary(Of String, HashSet(Of String))
        Dim graph As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each vdmTable As VDMTable In RunInfo.View.ReportTables
            If vdmTable IsNot Nothing AndAlso PanelLinking.Controls.ContainsKey(vdmTable.TableAlias) AndAlso Not graph.ContainsKey(vdmTable.TableAlias) Then
                graph(vdmTable.TableAlias) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If
        Next

        ' Only the run view's links count here; historical links are left out of the layout.
        For Each vdmTableLink As VDMTableLink In ReturnLinkingLayoutLinks(False)
            If String.IsNullOrWhiteSpace(vdmTableLink.SourceTable) OrElse String.IsNullOrWhiteSpace(vdmTableLink.DestinationTable) Then Continue For
            If Not graph.ContainsKey(vdmTableLink.SourceTable) OrElse Not graph.ContainsKey(vdmTableLink.DestinationTable) Then Continue For

            graph(vdmTableLink.SourceTable).Add(vdmTableLink.DestinationTable)
            graph(vdmTableLink.DestinationTable).Add(vdmTableLink.SourceTable)
        Next

        Return graph
    End Function

    ''' <summary>
    ''' Collects every non-null link from each source table of the run view. When includeHistorical
    ''' is set, it also adds the selected connection's historical links. Any exception while reading
    ''' the connection is caught, leaving only the run view links.
    ''' </summary>
    Private Function ReturnLinkingLayoutLinks(includeHistorical As Boolean) As List(Of VDMTableLink)
        Dim links As New List(Of VDMTableLink)()

        If RunInfo IsNot Nothing AndAlso RunInfo.View IsNot Nothing Then
            For Each sourceTable As VDMTable In RunInfo.View.VDMSourceTables
                If sourceTable Is Nothing OrElse sourceTable.Links Is Nothing Then Continue For
                For Each vdmTableLink As VDMTableLink In sourceTable.Links
                    If vdmTableLink IsNot Nothing Then links.Add(vdmTableLink)
                Next
            Next
        End If

        If includeHistorical Then
            Try
                Dim connection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                If connection IsNot Nothing AndAlso connection.HistoricalLinks IsNot Nothing Then
                    For Each vdmTableLink As VDMTableLink In connection.HistoricalLinks
                        If vdmTableLink IsNot Nothing Then links.Add(vdmTableLink)
                    Next
                End If
            Catch ex As Exception
                'Swallow errors here, relationships will still come from the run view links.
            End Try
        End If

        Return links
    End Function

    ''' <summary>
    ''' Splits the graph into connected groups by breadth-first search. Starting aliases are tried
    ''' with the most links first, then by name, so each group begins with its best-linked member.
    ''' With edges A-B and B-C and an unlinked D, the search yields [B, A, C] and then [D]. Groups
    ''' are returned largest first, ties broken by first alias, so unlinked tables, each a group of
    ''' one, come last.
    ''' </summary>
    Private Function ReturnLinkingTableComponents(graph As Dictionary(Of String, HashSet(Of String))) As List(Of List(Of String))
        Dim components As New List(Of List(Of String))()
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each tableAlias As String In graph.Keys.OrderByDescending(Function(name) graph(name).Count).ThenBy(Function(name) name)
            If visited.Contains(tableAlias) Then Continue For

            Dim component As New List(Of String)()
            Dim queue As New Queue(Of String)()
            queue.Enqueue(tableAlias)
            visited.Add(tableAlias)

            While queue.Count > 0
                Dim currentAlias As String = queue.Dequeue()
                component.Add(currentAlias)

                ' Neighbours are queued alphabetically and marked visited when queued, so each
                ' alias enters exactly one group, once.
                For Each relatedAlias As String In graph(currentAlias).OrderBy(Function(name) name)
                    If visited.Contains(relatedAlias) Then Continue For
                    visited.Add(relatedAlias)
                    queue.Enqueue(relatedAlias)
                Next
            End While

            components.Add(component)
        Next

        Return components.OrderByDescending(Function(component) component.Count).ThenBy(Function(component) component.FirstOrDefault()).ToList()
    End Function

    ''' <summary>
    ''' Picks the alias with the most links, ties broken by name. A group always holds at least its
    ''' starting alias, so First does not fail.
    ''' </summary>
    Private Function ReturnLinkingComponentRoot(component As List(Of String), graph As Dictionary(Of String, HashSet(Of String))) As String
        Return component.OrderByDescending(Function(aliasName) graph(aliasName).Count).ThenBy(Function(aliasName) aliasName).First()
    End Function

    ''' <summary>
    ''' Gives each alias in the group a level equal to its hop count from root, found by
    ''' breadth-first search limited to the group's aliases. In the A-B-C example, B is level 0 and
    ''' A and C are level 1, so B takes the first column and A and C share the second.
    ''' </summary>
    Private Function ReturnLinkingComponentLevels(root As String, component As List(Of String), graph As Dictionary(Of String, HashSet(Of String))) As Dictionary(Of Integer, List(Of String))
        Dim componentAliases As New HashSet(Of String)(component, StringComparer.OrdinalIgnoreCase)
        Dim levels As New Dictionary(Of Integer, List(Of String))()
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim queue As New Queue(Of Tuple(Of String, Integer))()
        queue.Enqueue(Tuple.Create(root, 0))
        visited.Add(root)

        While queue.Count > 0
            Dim current As Tuple(Of String, Integer) = queue.Dequeue()
            If Not levels.ContainsKey(current.Item2) Then levels(current.Item2) = New List(Of String)()
            levels(current.Item2).Add(current.Item1)

            ' Neighbour order only affects the order inside a level, which the caller re-sorts
            ' alphabetically.
            For Each relatedAlias As String In graph(current.Item1).OrderByDescending(Function(aliasName) graph(aliasName).Count).ThenBy(Function(aliasName) aliasName)
                If Not componentAliases.Contains(relatedAlias) OrElse visited.Contains(relatedAlias) Then Continue For
                visited.Add(relatedAlias)
                queue.Enqueue(Tuple.Create(relatedAlias, current.Item2 + 1))
            Next
        End While

        ' Any alias the search did not reach is put in level 0, so every member of the group still
        ' gets a column.
        For Each tableAlias As String In component
            If Not visited.Contains(tableAlias) Then
                If Not levels.ContainsKey(0) Then levels(0) = New List(Of String)()
                levels(0).Add(tableAlias)
            End If
        Next

        Return levels
    End Function

    ''' <summary>
    ''' Starting at preferred, tries 81 positions, each moved down by half of the table height plus
    ''' the vertical gap. It returns the first whose rectangle intersects no placed rectangle; X
    ''' never changes. A height of 120 with a gap of 30 gives steps of 75 pixels. Rectangles that
    ''' only share an edge do not count as intersecting.
    ''' </summary>
    Private Function FindOpenLinkingArrangeLocation(tableAlias As String, tableSize As Size, preferred As Point, placedBounds As Dictionary(Of String, Rectangle)) As Point
        Dim gap As Size = LinkingTableGap()
        Dim candidate As Point = preferred

        For attempt As Integer = 0 To 80
            Dim currentLocation As Point = New Point(candidate.X, candidate.Y + attempt * CInt((tableSize.Height + gap.Height) / 2))
            Dim candidateBounds As Rectangle = New Rectangle(currentLocation, tableSize)
            Dim overlaps As Boolean = placedBounds.Values.Any(Function(bounds) bounds.IntersectsWith(candidateBounds))

            If Not overlaps Then Return currentLocation
        Next

        ' If all 81 positions collide, the preferred point is returned and the overlap is
        ' accepted.
        Return candidate
    End Function

    ''' <summary>
    ''' Moves the named panel and copies its raw pixel bounds into the matching VDMTable; an alias
    ''' with no panel is ignored.
    ''' </summary>
    Private Sub MoveLinkingTable(tableAlias As String, location As Point)
        If PanelLinking.Controls.ContainsKey(tableAlias) = False Then Exit Sub

        Dim panelTable As Control = PanelLinking.Controls(tableAlias)
        panelTable.Left = location.X
        panelTable.Top = location.Y

        Dim vdmTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, tableAlias)
        If vdmTable IsNot Nothing Then
            vdmTable.Left = panelTable.Left
            vdmTable.Top = panelTable.Top
            vdmTable.Width = panelTable.Width
            vdmTable.Height = panelTable.Height
        End If
    End Sub

    ''' <summary>
    ''' Selected link lines use 9 rather than 7, passed through DpiPx with PanelLinking.
    ''' </summary>
    Private Function LinkingLineWidth(Optional selected As Boolean = False) As Single
        Return DpiPx(If(selected, 9, 7), PanelLinking)
    End Function

End Class
