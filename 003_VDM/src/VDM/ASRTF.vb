' Holds the RTF export settings: an on/off flag, a public output name and an RTFOptions object
' built on the library's RtfExportOptions. ASRTF.Clone copies the holder and then swaps in an
' Options copy from RTFOptions.Clone.
Imports DevExpress.XtraPrinting

Imports System.ComponentModel



Namespace VDM
Public Class ASRTF
    Private _EnabledProp As Boolean
    Private _Options As RTFOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.RTFOptions
    End Sub

    ''' <summary>
    ''' Shallow copy first, then a separate Options. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASRTF
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function

    Public Overrides Function ToString() As String
        Return ""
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
    Public Property Options() As RTFOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As RTFOptions)
            Me._Options = Value
        End Set
    End Property
End Class
Public Class RTFOptions
    Inherits RtfExportOptions
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A shallow MemberwiseClone typed as the base class. Nested reference-type settings stay
    ''' shared with the original.
    ''' </summary>
    Public Overloads Function Clone() As RtfExportOptions
        Dim R As Object = MyBase.MemberwiseClone

        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class
End Namespace
