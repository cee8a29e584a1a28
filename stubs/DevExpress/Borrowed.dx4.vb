' Borrowed by dx4 until dx1's versions land: minimal stand-ins for DevExpress XtraBars / XtraEditors / Utils base types that dx4's types derive from.
Namespace DevExpress.Utils
    Public Class AppearanceObject
    End Class
End Namespace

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
    Public Class BarSubItem
        Inherits BarItem
    End Class
    Public Class BarEditItem
        Inherits BarItem
    End Class
    Public Class RibbonGalleryBarItem
        Inherits BarButtonItem
    End Class
    Public Class PopupMenu
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Class RibbonPageGroup
        Inherits System.ComponentModel.Component
    End Class
    Public Class RibbonPage
        Inherits System.ComponentModel.Component
    End Class
    Public Class RibbonPageCategory
        Inherits System.ComponentModel.Component
    End Class
    Public Class BackstageViewButtonItem
        Inherits System.ComponentModel.Component
    End Class
    Public Class BackstageViewTabItem
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItemComboBox
        Inherits System.ComponentModel.Component
    End Class
    Public Class RepositoryItemFontEdit
        Inherits RepositoryItemComboBox
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Public Sub New(owner As Object)
        End Sub
    End Class
End Namespace

Namespace DevExpress.DataAccess
    Public Enum DocumentLoadingBehavior
        [Default]
        LoadAsIs
        LoadSafely
    End Enum
End Namespace

Namespace DevExpress.XtraPivotGrid
    Public Class PivotGridControl
        Inherits Control
    End Class
End Namespace
