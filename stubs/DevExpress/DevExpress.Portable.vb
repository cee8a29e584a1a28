' Stands in for DevExpress Portable: a padding value.
Namespace DevExpress.Portable
    Public Structure PortablePadding
        Public Sub New(left As Integer, top As Integer, right As Integer, bottom As Integer)
            Me.Left = left : Me.Top = top : Me.Right = right : Me.Bottom = bottom
        End Sub
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Right As Integer
        Public Property Bottom As Integer
    End Structure
End Namespace
