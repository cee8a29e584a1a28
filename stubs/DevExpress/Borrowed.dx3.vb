' Borrowed by dx3 (stands in for DevExpress types owned by another helper; dropped when the owner's version lands).
' DevExpress.Utils.DefaultBoolean: taken from Borrowed.dx2.vb.

Namespace DevExpress.XtraBars
    Public Class BarItem
        Inherits System.ComponentModel.Component
    End Class
    Public Class BarButtonItem
        Inherits BarItem
    End Class
    Public Class BarCheckItem
        Inherits BarItem
    End Class
    Public Class BarEditItem
        Inherits BarItem
    End Class
    Public Class BarStaticItem
        Inherits BarItem
    End Class
    Public Class BarLinkContainerItem
        Inherits BarItem
    End Class
    Public Class BarButtonGroup
        Inherits BarItem
    End Class
    Public Class RibbonGalleryBarItem
        Inherits BarItem
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Class RibbonControl
        Inherits Control
    End Class
    Public Class RibbonStatusBar
        Inherits Control
    End Class
    Public Class RibbonPage
        Inherits System.ComponentModel.Component
    End Class
    Public Class RibbonPageGroup
        Inherits System.ComponentModel.Component
    End Class
    Public Class RibbonPageCategory
        Inherits System.ComponentModel.Component
    End Class
End Namespace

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

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItemComboBox
        Inherits System.ComponentModel.Component
    End Class
End Namespace
