' Stands in for DevExpress DevExpress.LookAndFeel: skin names and styles are kept and handed back; drawing stays Windows Forms'.
Imports System.ComponentModel

Namespace DevExpress.LookAndFeel

    Public Enum LookAndFeelStyle
        Flat
        UltraFlat
        Style3D
        Office2003
        Skin
    End Enum

    Public Enum ActiveLookAndFeelStyle
        Flat
        UltraFlat
        Style3D
        Office2003
        WindowsXP
        Skin
    End Enum

    Public Class SkinSvgPalette
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
        Public Class WXICompact
            Public Shared ReadOnly Property Calmness As New SkinSvgPalette("WXI Compact/Calmness")
            Public Shared ReadOnly Property Clearness As New SkinSvgPalette("WXI Compact/Clearness")
            Public Shared ReadOnly Property Darkness As New SkinSvgPalette("WXI Compact/Darkness")
            Public Shared ReadOnly Property OfficeBlack As New SkinSvgPalette("WXI Compact/Office Black")
            Public Shared ReadOnly Property OfficeColorful As New SkinSvgPalette("WXI Compact/Office Colorful")
            Public Shared ReadOnly Property OfficeDarkGray As New SkinSvgPalette("WXI Compact/Office Dark Gray")
            Public Shared ReadOnly Property OfficeWhite As New SkinSvgPalette("WXI Compact/Office White")
            Public Shared ReadOnly Property Sharpness As New SkinSvgPalette("WXI Compact/Sharpness")
        End Class
    End Class

    Public Class UserLookAndFeel
        Private Shared _default As UserLookAndFeel
        Public Event StyleChanged As EventHandler
        Public Sub New()
        End Sub
        Public Sub New(owner As Object)
            Me.Owner = owner
        End Sub
        Public ReadOnly Property Owner As Object
        Public Shared ReadOnly Property [Default] As UserLookAndFeel
            Get
                If _default Is Nothing Then _default = New UserLookAndFeel()
                Return _default
            End Get
        End Property
        Private _skin As String = "DevExpress Style"
        Public Property SkinName As String
            Get
                Return _skin
            End Get
            Set(value As String)
                _skin = value : RaiseEvent StyleChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property ActiveSvgPaletteName As String = ""
        Public ReadOnly Property ActiveSkinName As String
            Get
                Return If(UseDefaultLookAndFeel AndAlso Me IsNot [Default], [Default].SkinName, SkinName)
            End Get
        End Property
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public ReadOnly Property ActiveStyle As ActiveLookAndFeelStyle
            Get
                ' Style is mapped onto ActiveLookAndFeelStyle by member name, so WindowsXP never
                ' comes back here, even with UseWindowsXPTheme set, unlike DevExpress, where the
                ' Windows XP theme setting can make the active style WindowsXP.
                Return CType([Enum].Parse(GetType(ActiveLookAndFeelStyle), Style.ToString()), ActiveLookAndFeelStyle)
            End Get
        End Property
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property UseWindowsXPTheme As Boolean
        Public Property SkinMaskColor As Color
        Public Property SkinMaskColor2 As Color
        Public Sub SetSkinStyle(skinName As String)
            Me.SkinName = skinName : Style = LookAndFeelStyle.Skin : UseDefaultLookAndFeel = False
        End Sub
        Public Sub SetSkinStyle(skinName As String, paletteName As String)
            SetSkinStyle(skinName) : ActiveSvgPaletteName = paletteName
        End Sub
        Public Sub SetSkinStyle(palette As SkinSvgPalette)
            Dim parts = palette.Name.Split("/"c)
            SetSkinStyle(parts(0), parts(parts.Length - 1))
        End Sub
        Public ReadOnly Property ActiveLookAndFeel As UserLookAndFeel
            Get
                Return If(UseDefaultLookAndFeel AndAlso Me IsNot [Default], [Default], Me)
            End Get
        End Property
        Public Shared Property CompactUIMode As Boolean

        ' Compact mode only sizes controls more tightly; the stand-in keeps the choice.
        Public Shared Sub ForceCompactUIMode(enabled As Boolean, Optional updateOpenForms As Boolean = False)
            CompactUIMode = enabled
        End Sub
        Public Sub SetFlatStyle()
            Style = LookAndFeelStyle.Flat
        End Sub
        Public Sub SetDefaultStyle()
            Style = LookAndFeelStyle.Skin
        End Sub
        Public Sub Assign(source As UserLookAndFeel)
            If source Is Nothing Then Return
            SkinName = source.SkinName : Style = source.Style : UseDefaultLookAndFeel = source.UseDefaultLookAndFeel
        End Sub
        Public Function GetMaskColor() As Color
            Return SkinMaskColor
        End Function
    End Class

    Public Class DefaultLookAndFeel
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return UserLookAndFeel.Default
            End Get
        End Property
    End Class

End Namespace
