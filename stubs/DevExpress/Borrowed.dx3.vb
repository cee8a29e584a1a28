' Borrowed by dx3 (stands in for DevExpress types owned by another helper; dropped when the owner's version lands).
' DevExpress.Utils.DefaultBoolean: taken from Borrowed.dx2.vb.



Namespace DevExpress.XtraBars.Docking
    Public Class DockManager
        Inherits System.ComponentModel.Component
        Public ReadOnly Property RootPanels As New List(Of DockPanel)
        Public ReadOnly Property TopZIndexControls As New List(Of String)
        Public Property Form As ContainerControl
        Public Property ImageStream As Object
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Function AddPanel(dock As DockingStyle) As DockPanel
            Dim p As New DockPanel() With {.Dock = CType(dock, DockStyle)}
            RootPanels.Add(p)
            Form?.Controls.Add(p)
            Return p
        End Function
    End Class
    Public Enum DockingStyle
        Float = 0
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
        Fill = 5
    End Enum
    Public Class DockPanel
        Inherits Panel
        Public Property ID As Guid
        Public Property OriginalSize As Size
    End Class
End Namespace

' Members the dx3 designer needs on dx1's types, until dx1 has them.
Namespace DevExpress.XtraBars.Ribbon
    Partial Public Class RibbonPageCategory
        Public Property AutoStretchPageHeaders As Boolean
    End Class
    Partial Public Class RibbonPageGroup
        Public Property SuperTip As DevExpress.Utils.SuperToolTip
    End Class
End Namespace

Namespace DevExpress.XtraBars
    Partial Public Class BarButtonItem
        Public Property CloseSubMenuOnClickMode As DevExpress.Utils.DefaultBoolean = DevExpress.Utils.DefaultBoolean.Default
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    Partial Public Class RepositoryItemComboBox
        Public ReadOnly Property AppearanceDropDown As New DevExpress.Utils.AppearanceObject()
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

