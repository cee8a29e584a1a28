' Borrowed by dx3 (stands in for DevExpress types owned by another helper; dropped when the owner's version lands).
' DevExpress.Utils.DefaultBoolean: taken from Borrowed.dx2.vb.



Namespace DevExpress.XtraBars.Docking
    Public Class DockManager
        Inherits System.ComponentModel.Component
    End Class
    Public Class DockPanel
        Inherits Panel
    End Class
End Namespace

Namespace DevExpress.XtraBars.Docking2010
    Public Class DocumentManager
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace DevExpress.XtraBars.Docking2010.Views
    Public Class DocumentEventArgs
        Inherits EventArgs
    End Class
End Namespace

