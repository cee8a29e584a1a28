' Borrowed by dx4 until dx1's versions land: minimal stand-ins for DevExpress XtraBars.Ribbon backstage items that dx4's dashboard backstage types derive from.

Namespace DevExpress.XtraBars.Ribbon
    Public Class BackstageViewButtonItem
        Inherits System.ComponentModel.Component
    End Class
    Public Class BackstageViewTabItem
        Inherits System.ComponentModel.Component
    End Class
End Namespace


