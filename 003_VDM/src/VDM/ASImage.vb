' Holds the image export settings: an on/off flag, a public output name and an ImageOptions object
' built on the library's ImageExportOptions. ASImage.Clone copies the holder and then swaps in a
' copy of the options from ImageOptions.Clone.
Imports System.ComponentModel
Imports DevExpress.XtraPrinting


Namespace VDM
Public Class ASImage
    Private _EnabledProp As Boolean
    Private _Options As VDM.ImageOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.ImageOptions
    End Sub

    ''' <summary>
    ''' After the shallow copy, both objects point at the same Options, so the second step gives the
    ''' copy its own. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASImage
        Clone = Me.MemberwiseClone
        Clone.Options = Clone.Options.Clone()
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

    <EditorBrowsable(EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Options() As VDM.ImageOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As VDM.ImageOptions)
            Me._Options = Value
        End Set
    End Property

    <DisplayName("Enabled"), Category("Export")>
    Public Property Enabled() As Boolean
        Get
            Return Me._EnabledProp
        End Get

        Set(ByVal Value As Boolean)
            Me._EnabledProp = Value
        End Set
    End Property
End Class

Public Class ImageOptions
    Inherits ImageExportOptions

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A shallow copy. Nested reference-type settings remain shared with the source object.
    ''' </summary>
    Public Overloads Function Clone() As ImageOptions
        Dim R As ImageOptions = MyBase.MemberwiseClone

        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function


End Class
End Namespace
