' Holds the plain-text export settings: an on/off flag, a public output name and a TextOptions
' object built on the library's TextExportOptions. ASText.Clone copies the holder and then gives
' it its own TextOptions, which TextOptions.Clone builds from three settings plus a cloned
' Encoding.
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Namespace VDM
Public Class ASText
    Private _EnabledProp As Boolean
    Private _Options As TextOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.TextOptions
    End Sub
    ''' <summary>
    ''' The shallow copy shares Options until the second step replaces it. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASText
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function
    Public Overrides Function ToString() As String
        Return ""
    End Function
    <TypeConverter(GetType(ExpandableObjectConverter)), EditorBrowsableAttribute(EditorBrowsableState.Always)>
    Public Property Options() As TextOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As TextOptions)
            Me._Options = Value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return Me._EnabledProp
        End Get

        Set(ByVal Value As Boolean)
            Me._EnabledProp = Value
        End Set
    End Property

End Class
Public Class TextOptions
    Inherits TextExportOptions
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Only the separator, the quoting rule, the text mode and a clone of Encoding are carried
    ''' over. Everything else keeps the new instance's defaults, and a Nothing Encoding would throw.
    ''' </summary>
    Public Overloads Function Clone() As TextOptions
        Dim R As TextOptions = New TextOptions
        With Me
            R.QuoteStringsWithSeparators = Me.QuoteStringsWithSeparators
            R.Separator = Me.Separator
            R.TextExportMode = Me.TextExportMode
            R.Encoding = Me.Encoding.Clone
        End With
        Return R
    End Function
    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class
End Namespace
