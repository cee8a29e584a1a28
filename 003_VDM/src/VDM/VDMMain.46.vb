' Adds eight-column rows to a DataTable, starts drag operations from the tree and result controls,
' switches the chart-2 option controls on or off by chart type, walks TreeList node ancestry,
' refreshes the connection icons of the top-level database nodes in two trees, and enables the
' query controls. Option Compare Text makes every string comparison here ignore case, including
' the chart-type Select Case and the MODULES check. The mouse-move handler reads the dragNode and
' dragStartPoint fields and does nothing until dragNode is set. GetLevel and GetRoot pair up: the
' depth from the first is the climb count for the second.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList.StyleFormatConditions
Imports System.Drawing
Imports System.Math
Imports DevExpress.XtraPrinting
Imports System.IO
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.Data.Filtering
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports NAudio.Wave
Imports MathWorks.MATLAB.NET.Arrays
Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraEditors.DXMenu
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraBars
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports System.Drawing.Drawing2D
Imports MathNet.Numerics.Statistics
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Dashboard.Designer
Imports DevExpress.Office.Model
Imports DevExpress.XtraBars.Ribbon
Imports System.Net.Http
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.CodeDom
Imports System.Windows.Forms.Design
Imports CaptureFormHandler
Imports CrystalDecisions.CrystalReports.Engine
Imports GMap.NET
Imports DevExpress.XtraMap
Imports CrystalDecisions.Shared
Imports PurchaseAssistant
Imports EasyMonitor.MySqlDatabase.Connector
Imports System.Security.Cryptography
Imports CFMDBManager
Imports System.Linq.Dynamic

Namespace VDM
Partial Public Class VDMMain
    Inherits RibbonForm

    ''' <summary>
    ''' Fills a new row by position: each string goes into the column with the same index, so the
    ''' caller's argument order must match the table's column order. The table needs at least eight
    ''' columns or row(7) throws, and any columns past index 7 keep the defaults NewRow gave them.
    ''' </summary>
    Private Sub AddDataRow(ByVal table As DataTable, ByVal string0 As String, ByVal string1 As String, ByVal string2 As String, ByVal string3 As String, ByVal string4 As String, ByVal string5 As String,
                            ByVal string6 As String, ByVal string7 As String)
        ' Create a new row from the DataTable schema.
        Dim row As DataRow = table.NewRow()

        ' Set column values for the new row.
        row(0) = string0
        row(1) = string1
        row(2) = string2
        row(3) = string3
        row(4) = string4
        row(5) = string5
        row(6) = string6
        row(7) = string7

        ' Add the row to the Rows collection.
        table.Rows.Add(row)

    End Sub

#Region "Dragging Report Results"

    ''' <summary>
    ''' Runs on the form's own MouseUp, as its Handles clause states, not on an event of the results
    ''' control. It clears mouseIsDown, then calls DoDragDrop on dvgReportResults with
    ''' reportDragNode and DragDropEffects.None as the only permitted effect; the returned effect is
    ''' not used.
    ''' </summary>
    Private Sub dvgReportResults_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        mouseIsDown = False
        Dim x = dvgReportResults.DoDragDrop(reportDragNode, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Handles the draging of label file items for querying purposes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tvFiles_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvFiles.MouseMove

        Try

            ' Nothing happens until dragNode has been assigned; this handler only decides when
            ' pointer movement becomes a drag.
            If Not Nothing Is dragNode Then
#Disable Warning BC42016 ' Conversion from 'Integer' to 'MouseButtons' implies a value that is outside the range of the underlying enumeration type.
                If 0 <> (e.Button And -1) Then
#Enable Warning BC42016 ' Conversion from 'Integer' to 'MouseButtons' implies a value that is outside the range of the underlying enumeration type.
                    ' Distance is measured from dragStartPoint, which must already hold the press
                    ' position for the current drag when moves arrive.
                    Dim DeltaX As Integer = e.X - dragStartPoint.X
                    Dim DeltaY As Integer = e.Y - dragStartPoint.Y
                    ' The system double-click rectangle is the drag threshold, so small jitter
                    ' during a click is not taken as a drag. With a 4 by 4 size, a move of 3 right
                    ' and 5 down starts the drag because 5 >= 4, while 3 and 3 does not.
                    If Abs(DeltaX) >= SystemInformation.DoubleClickSize.Width OrElse Abs(DeltaY) >= SystemInformation.DoubleClickSize.Height Then
                        ' DoDragDrop blocks until the drop finishes and offers only the Move
                        ' effect; its result is not used.
                        Dim x2 = tvFiles.DoDragDrop(dragNode, DragDropEffects.Move)
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles the chart types at chart 2
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmbChartType2_TextChanged(sender As Object, e As EventArgs) Handles cmbChartType2.TextChanged

        ' Both 3D angles on the first chart area of chtVDM1 are set to 30 on every text change,
        ' before the type is examined. The chart must have at least one chart area.
        chtVDM1.ChartAreas(0).Area3DStyle.Rotation = 30
        chtVDM1.ChartAreas(0).Area3DStyle.Inclination = 30

        ' Matching ignores case but not spacing, so the double spaces in labels such as "Pies
        ' (3D)" must be kept, or the text falls through to Case Else.
        Select Case cmbChartType2.Text

            ' The tube types disable and uncheck trend, average and Bollinger, so a disabled
            ' option cannot stay active. Smart labels are disabled but keep their checked state,
            ' and the five ML boxes are disabled.
            Case "Tubes Chart (3D)"

                chkShowTrend2.Enabled = False
                chkShowAvg2.Enabled = False
                chkSmartLabels2.Enabled = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Checked = False

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False

            Case "Long Tubes Chart (2D)"

                chkShowTrend2.Enabled = False
                chkShowAvg2.Enabled = False
                chkSmartLabels2.Enabled = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Checked = False

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False


            ' Pie types enable every option and all five ML boxes but change no checked state, so
            ' earlier selections carry over.
            Case "Pies  (3D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkSmartLabels2.Enabled = True
                chkChart2BollingerBands.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False

            Case "Synch Pies  (3D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkSmartLabels2.Enabled = True
                chkChart2BollingerBands.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False


            ' Polar, the area variants, radar and the gauge disable and uncheck trend, average and
            ' Bollinger and disable the ML boxes, but keep smart labels available.
            Case "Polar (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False


            Case "Area (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False

            ' Among the listed types, only the gauge enables grpChart2Options; every other listed
            ' case disables it.
            Case "Circular Gauge (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = True

            Case "Inverted Area  (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False


            ' Horizontal clustered bars are the only case that disables trend, average and
            ' Bollinger while still enabling the five ML boxes.
            Case "Clustered Bar(Horizontal)  (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False


            Case "Radar (2D)"

                chkShowTrend2.Enabled = False
                chkShowTrend2.Checked = False
                chkShowAvg2.Enabled = False
                chkShowAvg2.Checked = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False


            ' The mirror-bar and line-with-point types enable every option and all five ML boxes
            ' and, like the pies, leave checked states as they were.
            Case "Mirror Bars (2D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkChart2BollingerBands.Enabled = True
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False

            Case "Mirror Bars With Lines (2D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkChart2BollingerBands.Enabled = True
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False


            Case "Lines With Points (2D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkChart2BollingerBands.Enabled = True
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False

            Case "Lines With Points With Curve (2D)"

                chkShowTrend2.Enabled = True
                chkShowAvg2.Enabled = True
                chkChart2BollingerBands.Enabled = True
                chkSmartLabels2.Enabled = True

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

                grpChart2Options.Enabled = False


            ' The split-area and area-with-lines types follow the same rules as the other area
            ' types: options off and unchecked, smart labels on, ML boxes off.
            Case "Split Area - Lines With Inverted Area (2D)"

                chkShowTrend2.Enabled = False
                chkShowAvg2.Enabled = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True
                chkShowAvg2.Checked = False
                chkShowTrend2.Checked = False

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False

            Case "Area With Lines (2D)"

                chkShowTrend2.Enabled = False
                chkShowAvg2.Enabled = False
                chkChart2BollingerBands.Enabled = False
                chkChart2BollingerBands.Checked = False
                chkSmartLabels2.Enabled = True
                chkShowAvg2.Checked = False
                chkShowTrend2.Checked = False

                txtChart2ML1.Enabled = False
                txtChart2ML2.Enabled = False
                txtChart2ML3.Enabled = False
                txtChart2ML4.Enabled = False
                txtChart2ML5.Enabled = False

                grpChart2Options.Enabled = False


            ' Any other text, including an empty one, only enables the ML boxes. The check boxes
            ' and grpChart2Options keep whatever state the previous selection left.
            Case Else

                txtChart2ML1.Enabled = True
                txtChart2ML2.Enabled = True
                txtChart2ML3.Enabled = True
                txtChart2ML4.Enabled = True
                txtChart2ML5.Enabled = True

        End Select


    End Sub

    ''' <summary>
    ''' Counts ancestors recursively, adding one to level for each step to a parent and stopping at
    ''' a node with no parent. Starting from 0, a root returns 0 and a grandchild of a root returns
    ''' 2. Nothing returns the starting level unchanged.
    ''' </summary>
    Private Function GetLevel(ByVal node As TreeListNode, ByVal level As Integer) As Integer
        If node Is Nothing Then Return level
        If node.ParentNode Is Nothing Then Return level
        Return GetLevel(node.ParentNode, level + 1)
    End Function

    ''' <summary>
    ''' Climbs level parents, and level 0 returns the node itself. Passing GetLevel's result from a
    ''' start of 0 yields the top-level ancestor. If level exceeds the node's depth, node becomes
    ''' Nothing and reading its ParentNode throws.
    ''' </summary>
    Private Function GetRoot(ByVal node As TreeListNode, ByVal level As Integer) As TreeListNode
        If level = 0 Then
            Return node
        End If
        Return GetRoot(node.ParentNode, level - 1)
    End Function

    Public Sub ResetTVFilesImages()

        Try

            ' The icons are refreshed only in multiple-database mode; otherwise they are left
            ' unchanged.
            If AppSettings.MultipleDatabase = True Then
                ' Only top-level nodes are visited, and the same index i is applied to
                ' tvAdvQueryFiles. Both trees must therefore list their top-level nodes in the
                ' same order, and tvAdvQueryFiles needs at least as many nodes.
                For i = 0 To tvFiles.Nodes.Count - 1

                    ' The MODULES node is skipped, and with Option Compare Text any casing of that
                    ' name matches. Every other top-level value is used as a connection name.
                    If tvFiles.Nodes.Item(i).GetValue(0) <> "MODULES" Then

                        ' Names that DbConnections does not know get image 39 in both trees, in
                        ' the Else branch below.
                        If DbConnections.Exists(tvFiles.Nodes.Item(i).GetValue(0)) Then
                            ' The two branches differ only for an open connection: 38 for the
                            ' selected connection and 37 for the others. Connecting is 41, and
                            ' closed or any other state is 40, in both branches.
                            If DbConnections.SelectedConnection = tvFiles.Nodes.Item(i).GetValue(0) Then
                                ' The state is read once per node, and that single value sets the
                                ' normal and selected image in both trees, so the two trees always
                                ' show the same icon for a node.
                                Select Case DbConnections.Closed(tvFiles.Nodes.Item(i).GetValue(0), True)

                                    Case ConnectionState.Connecting
                                        tvFiles.Nodes.Item(i).ImageIndex = 41
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 41
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 41
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 41
                                    Case ConnectionState.Closed
                                        tvFiles.Nodes.Item(i).ImageIndex = 40
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 40
                                    Case ConnectionState.Open
                                        tvFiles.Nodes.Item(i).ImageIndex = 38
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 38
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 38
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 38
                                    Case Else
                                        tvFiles.Nodes.Item(i).ImageIndex = 40
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 40
                                End Select

                            Else
                                Select Case DbConnections.Closed(tvFiles.Nodes.Item(i).GetValue(0), True)

                                    Case ConnectionState.Connecting
                                        tvFiles.Nodes.Item(i).ImageIndex = 41
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 41
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 41
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 41
                                    Case ConnectionState.Closed
                                        tvFiles.Nodes.Item(i).ImageIndex = 40
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 40
                                    Case ConnectionState.Open
                                        tvFiles.Nodes.Item(i).ImageIndex = 37
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 37
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 37
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 37
                                    Case Else
                                        tvFiles.Nodes.Item(i).ImageIndex = 40
                                        tvFiles.Nodes.Item(i).SelectImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 40
                                        tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 40
                                End Select

                            End If


                        Else
                            tvFiles.Nodes.Item(i).ImageIndex = 39
                            tvFiles.Nodes.Item(i).SelectImageIndex = 39
                            tvAdvQueryFiles.Nodes.Item(i).ImageIndex = 39
                            tvAdvQueryFiles.Nodes.Item(i).SelectImageIndex = 39
                        End If
                    End If


                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Enables the search, SQL view and open controls and the recent and reset menu items. It only
    ''' enables them and does not check whether any connection is actually open.
    ''' </summary>
    Public Sub EnableForConnections()

        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True

        RecentToolStripMenuItem.Enabled = True
        ResetToolStripMenuItem.Enabled = True

    End Sub

#End Region

End Class
End Namespace
