' Stands in for DevExpress DevExpress.Skins: skin lookups answer with the system colours.
Namespace DevExpress.Skins

    Public Class SkinPaddingEdges
        Public Sub New()
        End Sub
        Public Sub New(all As Integer)
            Left = all : Right = all : Top = all : Bottom = all
        End Sub
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
    End Class

    Public Class SkinColor
        Public Property BackColor As Color = SystemColors.Control
        Public Property BackColor2 As Color = SystemColors.Control
        Public Property ForeColor As Color = SystemColors.ControlText
        Public Property BorderColor As Color = SystemColors.ControlDark
        Public Property SolidImageCenterColor As Color = SystemColors.Control
    End Class

    Public Class SkinElement
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Color As New SkinColor()
        Public ReadOnly Property ContentMargins As New SkinPaddingEdges()
        Public ReadOnly Property Properties As New Dictionary(Of String, Object)()
        Public ReadOnly Property Image As New SkinImage()
    End Class

    ''' A skin: elements by name, each with the system colours.
    Public Class Skin
        Private ReadOnly _elements As New Dictionary(Of String, SkinElement)
        Public Property Name As String
        Default Public ReadOnly Property Item(name As String) As SkinElement
            Get
                Dim e As SkinElement = Nothing
                If Not _elements.TryGetValue(name, e) Then e = New SkinElement(name) : _elements(name) = e
                Return e
            End Get
        End Property
        Public Function TranslateColor(c As Color) As Color
            Return c
        End Function
        ''' <summary>
        ''' Gives the colour back unchanged, as TranslateColor does, whereas DevExpress maps a
        ''' system colour to the matching colour of the active skin.
        ''' </summary>
        Public Function GetSystemColor(c As Color) As Color
            Return c
        End Function
        Public ReadOnly Property Colors As New Dictionary(Of String, Color)()
        Public ReadOnly Property Properties As New Dictionary(Of String, Object)()
    End Class

    Friend Module Skins
        Friend ReadOnly Table As New Dictionary(Of String, Skin)
        Friend Function [For](kind As String, provider As Object) As Skin
            Dim key = kind & "/" & Convert.ToString(TryCast(provider, DevExpress.LookAndFeel.UserLookAndFeel)?.ActiveSkinName)
            Dim s As Skin = Nothing
            If Not Table.TryGetValue(key, s) Then s = New Skin() With {.Name = key} : Table(key) = s
            Return s
        End Function
    End Module

    Public Class CommonSkins
        Public Const SkinButton As String = "Button"
        Public Const SkinGroupPanelLight As String = "GroupPanelLight"
        Public Const SkinGroupPanel As String = "GroupPanel"
        Public Const SkinLabel As String = "Label"
        Public Const SkinTextBox As String = "TextBox"
        Public Shared Function GetSkin(provider As Object) As Skin
            Return Skins.For("Common", provider)
        End Function
    End Class

    Public Class RibbonSkins
        Public Const SkinStatusBarBackground As String = "StatusBarBackground"
        Public Const SkinFormCaption As String = "FormCaption"
        Public Shared Function GetSkin(provider As Object) As Skin
            Return Skins.For("Ribbon", provider)
        End Function
    End Class


    Public Class SkinContainer
        Public Property SkinName As String
    End Class

    Public Class SkinManager
        Public Shared ReadOnly Property [Default] As New SkinManager()
        Public ReadOnly Property Skins As New List(Of SkinContainer)()
        ''' <summary>
        ''' These form-skin calls do nothing in this stub, and AllowWindowGhosting is never read; in
        ''' DevExpress they switch skinned painting of form title bars and borders on or off.
        ''' </summary>
        Public Shared Sub EnableFormSkins()
        End Sub
        Public Shared Sub EnableMdiFormSkins()
        End Sub
        Public Shared Sub DisableFormSkins()
        End Sub
        Public Shared Property AllowWindowGhosting As Boolean
        Public Shared Sub EnableFormSkinsIfNotVista()
        End Sub
    End Class

    Public Class BarSkins
        Public Const SkinPopupMenuSeparator As String = "PopupMenuSeparator"
        Public Shared Function GetSkin(provider As Object) As Skin
            Return Skins.For("Bars", provider)
        End Function
    End Class

    ''' The picture a skin element draws with: a blank two-pixel strip.
    Public Class SkinImage
        Public Property Image As Image = New Bitmap(1, 2)
    End Class

    ''' An element to draw and where.
    Public Class SkinElementInfo
        Inherits DevExpress.Utils.Drawing.ObjectInfoArgs
        Public Sub New(element As SkinElement, bounds As Rectangle)
            Me.Element = element : Me.Bounds = bounds
        End Sub
        Public ReadOnly Property Element As SkinElement
    End Class

    ''' Draws a skin element as a bar of the element's border colour.
    Public Class SkinElementPainter
        Inherits DevExpress.Utils.Drawing.ObjectPainter
        Public Shared ReadOnly Property [Default] As New SkinElementPainter()
        Public Overrides Sub DrawObject(info As DevExpress.Utils.Drawing.ObjectInfoArgs)
            Dim element = TryCast(info, SkinElementInfo)?.Element
            info.Cache?.FillRectangle(If(element Is Nothing, SystemColors.ControlDark, element.Color.BorderColor), info.Bounds)
        End Sub
    End Class

End Namespace
