' Wraps the library's HTML export settings in HTMLOptions and pairs them with an on/off flag and a
' file name in ASHTML. ASHTML.Clone gives the copy its own options object.
Imports DevExpress.XtraPrinting

Public Class HTMLOptions
    Inherits HtmlExportOptions

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shadows the base Clone with a shallow field copy. At run time the object is still an
    ''' HTMLOptions, even though the declared return type is the base class.
    ''' </summary>
    Public Shadows Function Clone() As HtmlExportOptions
        Return MemberwiseClone()
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASHTML
    Private m_Enabled As Boolean
    Private m_Options As New HTMLOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Overrides Function ToString() As String
        Return ""
    End Function

    Public Function Clone() As ASHTML
        Dim Results As ASHTML

        Results = MemberwiseClone()
        ' The cast back to HTMLOptions succeeds because the clone keeps its runtime type.
        Results.Options = DirectCast(Results.Options.Clone, HTMLOptions)
        Clone = Results
    End Function

    Property Enabled As Boolean
        Set(value As Boolean)
            Me.m_Enabled = value
        End Set
        Get
            Enabled = Me.m_Enabled
        End Get
    End Property

    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As HTMLOptions
        Set(value As HTMLOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class
