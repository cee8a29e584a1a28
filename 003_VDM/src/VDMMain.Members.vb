Partial Class VDMMain

    ''' <summary>Depth of Node in its tree, counted from StartLevel at the node itself (a root node gives StartLevel).</summary>
    Friend Function NodeLevel(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal StartLevel As Integer) As Integer
        Dim Level As Integer = StartLevel
        Do While Node IsNot Nothing AndAlso Node.ParentNode IsNot Nothing
            Node = Node.ParentNode
            Level += 1
        Loop
        Return Level
    End Function

    ''' <summary>The connection node that owns Node, found Level parents up (no higher than the root).</summary>
    Friend Function ConnectionNode(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal Level As Integer) As DevExpress.XtraTreeList.Nodes.TreeListNode
        For i As Integer = 1 To Level
            If Node.ParentNode Is Nothing Then Exit For
            Node = Node.ParentNode
        Next
        Return Node
    End Function

End Class
