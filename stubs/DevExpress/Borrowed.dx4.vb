' Borrowed by dx4 until dx1's versions land: minimal stand-ins for DevExpress XtraBars.Ribbon backstage items and XtraBars.Commands.Ribbon.ShowCaptionButtonMode that dx4's dashboard bar types use.
Namespace DevExpress.XtraBars.Ribbon
    Public Class BackstageViewItemImage
        Public Property Image As Image
    End Class
    Public Class BackstageViewItemImageOptions
        Public ReadOnly Property ItemNormal As New BackstageViewItemImage
    End Class
    Public Class BackstageViewButtonItem
        Inherits System.ComponentModel.Component
        Public Property Name As String
        Public ReadOnly Property ImageOptions As New BackstageViewItemImageOptions
    End Class
    Public Class BackstageViewTabItem
        Inherits System.ComponentModel.Component
        Public Property Name As String
        Public Property ContentControl As Control
    End Class
End Namespace

Namespace DevExpress.XtraBars.Commands.Ribbon
    Public Enum ShowCaptionButtonMode
        [Default]
        Show
        Hide
    End Enum
End Namespace
