' Wraps the library's plain-text export settings in TextOptions and pairs them with an on/off flag
' and a file name in ASText. ASText.Clone gives the copy its own options object.
Imports DevExpress.XtraPrinting

Public Class TextOptions
    Inherits TextExportOptions

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Copies the separator, quoting and text-mode settings into a new instance. The encoding is
    ''' cloned, so the copy does not share it.
    ''' </summary>
    Public Function Clone() As TextOptions
        Dim Results As TextOptions

        Results = New TextOptions With
            {
            .QuoteStringsWithSeparators = QuoteStringsWithSeparators,
            .Separator = Separator,
            .TextExportMode = TextExportMode,
            .Encoding = CType(Encoding.Clone, System.Text.Encoding)
            }

        Clone = Results
    End Function


    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASText
    Private m_Enabled As Boolean
    Private m_Options As New TextOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function Clone() As ASText
        Dim Results As ASText

        ' The copy shares m_Options with the original until the next line replaces it with a
        ' separate copy.
        Results = MemberwiseClone()
        Results.Options = Results.Options.Clone
        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As TextOptions
        Set(value As TextOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

    Property Enabled As Boolean
        Set(value As Boolean)
            Me.m_Enabled = value
        End Set
        Get
            Enabled = Me.m_Enabled
        End Get
    End Property
End Class
