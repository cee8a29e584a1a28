' Holds the HTML export settings: an on/off flag, a public output name and an HTMLOptions object
' built on the library's HtmlExportOptions. ASHTML.Clone copies the holder and swaps in a copy of
' the options, so the two holders do not share one options object.
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Namespace VDM
Public Class ASHTML
    Private _EnabledProp As Boolean
    Private _Options As HTMLOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.HTMLOptions
    End Sub
    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Options must not be Nothing, or the second step throws.
    ''' </summary>
    Public Function Clone() As ASHTML
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function

    Public Property Enabled() As Boolean
        Get
            Return Me._EnabledProp
        End Get

        Set(ByVal Value As Boolean)
            Me._EnabledProp = Value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), EditorBrowsableAttribute(EditorBrowsableState.Always)>
    Public Property Options() As HTMLOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As HTMLOptions)
            Me._Options = Value
        End Set
    End Property

End Class
Public Class HTMLOptions
    Inherits HtmlExportOptions

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' MemberwiseClone is a shallow copy. Value settings are duplicated, but nested reference-type
    ''' settings stay shared with the original. The result is typed as the base class.
    ''' </summary>
    Public Overloads Function Clone() As HtmlExportOptions
        Dim R As Object = MyBase.MemberwiseClone
        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
End Namespace
