' Wraps the library's image export settings in ImageOptions and pairs them with an on/off flag and
' a file name in ASImage. ASImage.Clone gives the copy its own options object.
Imports DevExpress.XtraPrinting

Public Class ImageOptions
    Inherits ImageExportOptions

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Shadows the base Clone with a shallow field copy. After the cast to the base type, the
    ''' object is still an ImageOptions at run time, so returning it as ImageOptions works.
    ''' </summary>
    Public Shadows Function Clone() As ImageOptions
        Return DirectCast(MemberwiseClone(), ImageExportOptions)
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASImage
    Private m_Enabled As Boolean
    Private m_Options As New ImageOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function Clone() As ASImage
        Dim Results As ASImage

        Results = MemberwiseClone()
        Results.Options = Results.Options.Clone
        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As ImageOptions
        Set(value As ImageOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

    ''' <summary>
    ''' DisplayName and Category control how a property grid labels and groups this flag.
    ''' </summary>
    <System.ComponentModel.DisplayName("Enabled")>
    <System.ComponentModel.Category("Export")>
    Property Enabled As Boolean
        Set(value As Boolean)
            Me.m_Enabled = value
        End Set
        Get
            Enabled = Me.m_Enabled
        End Get
    End Property
End Class
