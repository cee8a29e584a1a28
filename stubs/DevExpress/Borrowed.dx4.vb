' Borrowed by dx4 until dx1's versions land: minimal stand-ins for DevExpress XtraBars / XtraEditors / LookAndFeel types that dx4's types derive from or hold.
Namespace DevExpress.XtraBars
    Public Class BarSubItem
        Inherits BarItem
    End Class
    Public Class PopupMenu
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Class BackstageViewButtonItem
        Inherits System.ComponentModel.Component
    End Class
    Public Class BackstageViewTabItem
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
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
