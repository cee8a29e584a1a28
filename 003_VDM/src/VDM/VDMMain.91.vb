' Turns the tree lists of row groups, column groups and measures into a DevExpress pivot grid
' layout, and builds the HTML captions those tree nodes show. The row and column handlers walk the
' top-level nodes of TLRowGroups and TLColumnGroups. Each node is resolved to a pivot field,
' placed in the row or column area as its own PivotGridGroup, and then only its first child is
' followed down through GroupNode or ColGroupNode. MeasuresbyNode moves the measure fields into
' the data area and picks numeric formats from the column types of the grid's DataTable source.
' Every field lookup shares one fallback: first the node key, then its upper-case form, then the
' last " / " segment of its caption with the <Date> tags that CaptionParameter adds removed.
' Option Compare Text makes the = string comparisons here case-insensitive, including the name
' match in DBFunctionTransaltion.
Option Compare Text
Imports System.Runtime.InteropServices
Imports DevExpress
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Data.OleDb
Imports DevExpress.XtraScheduler
Imports System.Drawing
Imports System.Drawing.Printing
Imports DevExpress.LookAndFeel
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraPivotGrid
Imports My.Resources
Imports DevExpress.XtraCharts
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Pdf.Native.BouncyCastle.Bcpg.OpenPgp
Imports DevExpress.DashboardCommon
Imports System.Media
Imports DevExpress.Office.History
Imports DevExpress.Pdf

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Builds a caption by walking the first-child chain from mnode and joining each node's second
    ''' column with " / ", while c counts the depth reached. Siblings after Nodes(0) are never
    ''' visited. When TLMeasures has nodes, the leaf also gets LevelNumberSymbols(c) in a grey span
    ''' followed by getLevelCaption(). Example: A with child B, called with c=0 and measures
    ''' present, gives "A / B &lt;span ...&gt;" plus one empty SPAN plus "&lt;/span&gt; " plus the
    ''' level caption.
    ''' </summary>
    Private Function GetNodeCaption(ByVal mnode As TreeListNode, ByVal c As Integer) As String
        If mnode.Nodes.Count > 0 Then
            If TLMeasures.Nodes.Count > 0 Then
                Return "" & mnode.GetValue(1) & " / " & GetNodeCaption(mnode.Nodes(0), c + 1)
            Else
                ' With no measures, each non-leaf level appends an empty grey SPAN after its
                ' child's caption, so the markup carries one such span per level above the leaf.
                Return "" & mnode.GetValue(1) & " / " & GetNodeCaption(mnode.Nodes(0), c + 1) & "<SPAN style=""color:#696969;""></SPAN>"
            End If
        Else
            If TLMeasures.Nodes.Count > 0 Then
                Return mnode.GetValue(1) & " <span style='color:#565656;'>" & LevelNumberSymbols(c) & "</span> " & getLevelCaption() & "<SPAN style=""color:#696969;""></SPAN>"
            Else
                Return mnode.GetValue(1) & ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns c copies of an empty grey SPAN; a c of zero or less never runs the loop and returns
    ''' "".
    ''' </summary>
    Private Function LevelNumberSymbols(ByVal c As Integer) As String
        Dim i As Integer
        Dim a As String = ""
        For i = 1 To c
            a = a & "<SPAN style=""color:#696969;""></SPAN>"
        Next i
        Return a
    End Function
    ''' <summary>
    ''' Counts every node in the tree: one for each top-level node, plus every node below it via
    ''' GetNodeCount. An empty tree gives 0.
    ''' </summary>
    Private Function GetMeasureNodesCount(ByVal tlc As TreeList) As Integer
        Dim c As Integer = 0
        For Each mnode As TreeListNode In tlc.Nodes
            c = c + 1
            If mnode.Nodes.Count > 0 Then
                For Each SNode As TreeListNode In mnode.Nodes
                    c = c + GetNodeCount(SNode)
                Next
            End If

        Next
        Return c
    End Function
    ''' <summary>
    ''' Returns the size of the subtree rooted at mnode, itself included. Each child is counted once
    ''' in the loop. For a child that has children, 1 is subtracted from the recursive result
    ''' because that call counts the child again. Example: a node with children X and Y, where Y has
    ''' one child, gives 1 + 1 + 1 + (2 - 1) = 4.
    ''' </summary>
    Private Function GetNodeCount(ByVal mnode As TreeListNode) As Integer
        Dim c As Integer = 0
        c = c + 1
        For Each childNode As TreeListNode In mnode.Nodes
            c = c + 1
            If childNode.Nodes.Count() > 0 Then
                c = c + GetNodeCount(childNode) - 1
            End If
        Next
        Return c
    End Function
    Private Sub RowGroupsbyNode(ByVal p160 As PivotGridControl)
        Try
            Dim node As TreeListNode
            Dim Relation As PivotGridGroup

            Dim p158 As PivotGridField
            For Each node In TLRowGroups.Nodes
                Relation = New PivotGridGroup
                ' Determine a group of fields. 
                Dim tvl As String = node.GetValue(0)
                ' The node's key in column 0 is tried as the field name first, then its upper-case
                ' form; a Nothing result is treated as not found.
                p158 = p160.Fields.Item(tvl)
                If p158 Is Nothing Then
                    p158 = p160.Fields.Item(tvl.ToUpper)
                End If
                If p158 Is Nothing Then
                    ' Fallback: the caption in column 1 may be a " / " path, so only its last
                    ' segment is used, with the <Date> tags from CaptionParameter removed. The
                    ' field's caption is then set to the name that matched.
                    Dim fcl() As String = Split(node.GetValue(1), " / ")
                    Dim tlc As String = fcl(fcl.Count - 1).Replace("</Date>", "")
                    tlc = tlc.Replace("<Date>", "")
                    p158 = p160.Fields.Item(tlc)
                    If p158 Is Nothing Then
                        p158 = p160.Fields.Item(tlc.ToUpper)
                        If p158 IsNot Nothing Then p158.Caption = tlc.ToUpper
                    Else
                        p158.Caption = tlc
                    End If

                End If
                ' A top-level node that matches no field is skipped, and its children are not
                ' visited either.
                If p158 Is Nothing Then Continue For

                p158.Area = PivotArea.RowArea
                Relation.Add(p158)
                ' Add this group to the PivotGridControl.Groups collection.    
                p160.Groups.Add(Relation)
                ' Only the first child continues the chain; GroupNode gives each deeper level its
                ' own one-field group in the row area.
                If node.Nodes.Count > 0 Then
                    GroupNode(node.Nodes(0), p160)
                End If
            Next

        Catch ec As Exception
            ' Any exception stops the remaining top-level nodes and is shown to the user; groups
            ' already added stay on the grid.
            XtraMessageBox.Show(ec.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors RowGroupsbyNode for TLColumnGroups, placing fields in the column area and descending
    ''' through ColGroupNode. The lookup rules are duplicated, so a change to one method needs the
    ''' same change in the other.
    ''' </summary>
    Private Sub ColumnGroupsbyNode(ByVal p160 As PivotGridControl)

        Try
            Dim node As TreeListNode
            Dim Relation As PivotGridGroup

            Dim p158 As PivotGridField
            For Each node In TLColumnGroups.Nodes
                Relation = New PivotGridGroup
                ' Determine a group of fields. 
                Dim tvl As String = node.GetValue(0)
                p158 = p160.Fields.Item(tvl)
                If p158 Is Nothing Then
                    p158 = p160.Fields.Item(tvl.ToUpper)
                End If
                If p158 Is Nothing Then
                    Dim fcl() As String = Split(node.GetValue(1), " / ")
                    Dim tlc As String = fcl(fcl.Count - 1).Replace("</Date>", "")
                    tlc = tlc.Replace("<Date>", "")
                    p158 = p160.Fields.Item(tlc)
                    If p158 Is Nothing Then
                        p158 = p160.Fields.Item(tlc.ToUpper)
                        If p158 IsNot Nothing Then p158.Caption = tlc.ToUpper
                    Else
                        p158.Caption = tlc
                    End If

                End If
                If p158 Is Nothing Then Continue For

                p158.Area = PivotArea.ColumnArea
                Relation.Add(p158)
                ' Add this group to the PivotGridControl.Groups collection.    
                p160.Groups.Add(Relation)
                If node.Nodes.Count > 0 Then
                    ColGroupNode(node.Nodes(0), p160)
                End If

            Next

        Catch es As Exception
            XtraMessageBox.Show(es.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Adds one column-area group for mnode and continues down its first child. Unlike the
    ''' top-level loop, a node with no matching field does not end the chain: its level is skipped
    ''' and the walk moves on to its first child. Each recursive call has its own Try, so an error
    ''' deep in the chain is reported there and the levels above keep what they added.
    ''' </summary>
    Private Sub ColGroupNode(ByVal mnode As TreeListNode, ByVal p160 As PivotGridControl)

        Try
            Dim Relation As PivotGridGroup
            ' Determine a group of fields. 
            Relation = New PivotGridGroup
            Dim tvl As String = mnode.GetValue(0)
            Dim p158 As PivotGridField
            p158 = p160.Fields.Item(tvl)
            If p158 Is Nothing Then
                p158 = p160.Fields.Item(tvl.ToUpper)
            End If
            If p158 Is Nothing Then
                Dim fcl() As String = Split(mnode.GetValue(1), " / ")
                Dim tlc As String = fcl(fcl.Count - 1).Replace("</Date>", "")
                tlc = tlc.Replace("<Date>", "")
                p158 = p160.Fields.Item(tlc)
                If p158 Is Nothing Then
                    p158 = p160.Fields.Item(tlc.ToUpper)
                    If p158 IsNot Nothing Then p158.Caption = tlc.ToUpper
                Else
                    p158.Caption = tlc
                End If
            End If
            If p158 Is Nothing Then
                If mnode.Nodes.Count > 0 Then ColGroupNode(mnode.Nodes(0), p160)
                Exit Sub
            End If

            p158.Area = PivotArea.ColumnArea
            Relation.Add(p158)
            ' Add this group to the PivotGridControl.Groups collection.    
            p160.Groups.Add(Relation)
            If mnode.Nodes.Count > 0 Then
                ColGroupNode(mnode.Nodes(0), p160)
            End If
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Row-area counterpart of ColGroupNode, with the same lookup, the same skip-and-continue rule
    ''' and the same per-call error handling.
    ''' </summary>
    Private Sub GroupNode(ByVal mnode As TreeListNode, ByVal p160 As PivotGridControl)

        Try
            Dim Relation As PivotGridGroup
            ' Determine a group of fields. 
            Relation = New PivotGridGroup
            Dim tvl As String = mnode.GetValue(0)
            Dim p158 As PivotGridField
            p158 = p160.Fields.Item(tvl)
            If p158 Is Nothing Then
                p158 = p160.Fields.Item(tvl.ToUpper)
            End If
            If p158 Is Nothing Then
                Dim fcl() As String = Split(mnode.GetValue(1), " / ")
                Dim tlc As String = fcl(fcl.Count - 1).Replace("</Date>", "")
                tlc = tlc.Replace("<Date>", "")
                p158 = p160.Fields.Item(tlc)
                If p158 Is Nothing Then
                    p158 = p160.Fields.Item(tlc.ToUpper)
                    If p158 IsNot Nothing Then p158.Caption = tlc.ToUpper
                Else
                    p158.Caption = tlc
                End If
            End If
            If p158 Is Nothing Then
                If mnode.Nodes.Count > 0 Then GroupNode(mnode.Nodes(0), p160)
                Exit Sub
            End If

            p158.Area = PivotArea.RowArea
            Relation.Add(p158)
            ' Add this group to the PivotGridControl.Groups collection.    
            p160.Groups.Add(Relation)
            If mnode.Nodes.Count > 0 Then
                GroupNode(mnode.Nodes(0), p160)
            End If
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub
    Private Function MeasuresbyNode(ByVal p160 As PivotGridControl) As PivotGridGroup
        Dim g As New PivotGridGroup
        Try
            ' With no measure nodes, the single "Measures paramters" field is used. If that field
            ' is missing, setting Area on Nothing throws, the empty Catch swallows it, and an
            ' empty group is returned.
            If TLMeasures.Nodes.Count = 0 Then
                Dim fval As String = "Measures paramters"
                p160.Fields.Item(fval).Area = PivotArea.DataArea
                p160.Fields.Item(fval).CellFormat.FormatType = Utils.FormatType.Numeric
                p160.Fields.Item(fval).CellFormat.FormatString = "n2"
                g.Add(p160.Fields.Item(fval))
            Else
                Dim dt As DataTable
                For Each Mnode As TreeListNode In TLMeasures.Nodes
                    Dim fval As String = Mnode.GetValue(0)
                    Dim p158 As PivotGridField
                    ' The key lookup is exact here, with no upper-case retry. When the caption
                    ' fallback matches, the field is renamed to the node key so that later lookups
                    ' by key find it.
                    p158 = p160.Fields.Item(fval)
                    If p158 Is Nothing Then
                        Dim fcl() As String = Split(Mnode.GetValue(1), " / ")
                        Dim tlc As String = fcl(fcl.Count - 1).Replace("</Date>", "")
                        tlc = tlc.Replace("<Date>", "")
                        p158 = p160.Fields.Item(tlc)
                        If p158 IsNot Nothing Then
                            p158.Name = fval
                            p158.Caption = fval
                        End If
                    End If
                    ' A node that matches nothing falls back to the "Measures paramters" field,
                    ' and fval changes so the column lookup below uses that name.
                    If p158 Is Nothing Then
                        fval = "Measures paramters"
                        p158 = p160.Fields.Item(fval)
                        p158.Name = fval
                        p158.Caption = fval
                    End If
                    p158.Area = PivotArea.DataArea
                    ' DataSource is assigned to a DataTable. A source of any other type throws
                    ' here, and the empty Catch swallows the error, leaving only the fields added
                    ' so far.
                    dt = p160.DataSource
                    ' The column is found by fval, which is still the node key when the caption
                    ' fallback matched.
                    Dim dc As DataColumn = dt.Columns(fval)
                    If dc Is Nothing Then
                        p158.CellFormat.FormatType = Utils.FormatType.Numeric
                        p158.CellFormat.FormatString = "n2"
                    Else
                        ' Names containing DATE, in any case, get the default n2 format whatever
                        ' the column type.
                        If fval.ToUpper.Contains("DATE") Then
                            p158.CellFormat.FormatType = Utils.FormatType.Numeric
                            p158.CellFormat.FormatString = "n2"
                        Else
                            ' The format follows the column type: strings get no format, Decimal
                            ' gets five decimals (n5), and Integer and every other type get two
                            ' (n2). Example: a Decimal value of 12.3 shows with five decimal
                            ' places.
                            Select Case dc.DataType
                                Case GetType(String)
                                    p158.CellFormat.FormatType = Utils.FormatType.None
                                Case GetType(Integer)
                                    p158.CellFormat.FormatType = Utils.FormatType.Numeric
                                    p158.CellFormat.FormatString = "n2"
                                Case GetType(Decimal)
                                    p158.CellFormat.FormatType = Utils.FormatType.Numeric
                                    p158.CellFormat.FormatString = "n5"
                                Case Else
                                    p158.CellFormat.FormatType = Utils.FormatType.Numeric
                                    p158.CellFormat.FormatString = "n2"
                            End Select
                        End If
                    End If


                    g.Add(p158)
                Next
            End If
        Catch ex As Exception

        End Try

        ' The group is returned even after an error, holding whatever fields were added before it.
        Return g
    End Function
    ''' <summary>
    ''' Wraps a "#name#" string as "&lt;Date&gt;name&lt;/Date&gt;", removing every '#'; other
    ''' strings come back unchanged. Example: "#OrderDate#" gives
    ''' "&lt;Date&gt;OrderDate&lt;/Date&gt;", which the field lookups above strip back to
    ''' "OrderDate". A lone "#" both starts and ends with '#', so it gives
    ''' "&lt;Date&gt;&lt;/Date&gt;".
    ''' </summary>
    Private Function CaptionParameter(ByVal str As String) As String
        CaptionParameter = str

        If str.StartsWith("#") AndAlso str.EndsWith("#") Then
            str = str.Replace("#", "")
            CaptionParameter = "<Date>" + str + "</Date>"
        End If
    End Function
    ''' <summary>
    ''' Maps a database function name to the Name of the first V64Functions entry whose DBFunction
    ''' equals it; under Option Compare Text the match ignores case. An unknown name is returned as
    ''' given.
    ''' </summary>
    Private Function DBFunctionTransaltion(ByVal fname As String) As String
        Dim i As Integer = DataBase.V64Functions.Count - 1
        For c As Integer = 0 To i
            If fname = DataBase.V64Functions(c).DBFunction Then
                Return DataBase.V64Functions(c).Name
            End If
        Next
        Return fname
    End Function

End Class
End Namespace
