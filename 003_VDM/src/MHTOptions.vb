' Wraps the library's MHT export settings in MHTOptions and pairs them with an on/off flag and a
' file name in ASMHT. ASMHT.Clone gives the copy its own options object.
Imports DevExpress.XtraPrinting

Public Class MHTOptions
    Inherits MhtExportOptions

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shadows the base Clone with a shallow field copy. At run time the object is still an
    ''' MHTOptions, even though the declared return type is the base class.
    ''' </summary>
    Public Shadows Function Clone() As MhtExportOptions
        Return MemberwiseClone()
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASMHT
    Private m_Enabled As Boolean
    Private m_Options As New MHTOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function Clone() As ASMHT
        Dim Results As ASMHT

        Results = MemberwiseClone()
        ' The cast back to MHTOptions succeeds because the clone keeps its runtime type.
        Results.Options = DirectCast(Results.Options.Clone, MHTOptions)
        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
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
    Property Options As MHTOptions
        Set(value As MHTOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class
