' Wraps the library's CSV export settings in CSVOptions and pairs them with an on/off flag and a
' file name in ASCSV. ASCSV.Clone relies on CSVOptions.Clone, so a copied entry gets its own
' options object, and editing one copy's settings leaves the other alone.
Imports DevExpress.XtraPrinting

Public Class CSVOptions
    Inherits CsvExportOptions

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Builds a fresh CSVOptions and copies the six CSV settings across. The encoding is cloned, so
    ''' the copy does not share it.
    ''' </summary>
    Public Function Clone() As CSVOptions
        Dim Results As New CSVOptions With
                {
                    .EncodeExecutableContent = EncodeExecutableContent,
                    .QuoteStringsWithSeparators = QuoteStringsWithSeparators,
                    .Separator = Separator,
                    .SkipEmptyColumns = SkipEmptyColumns,
                    .SkipEmptyRows = SkipEmptyRows,
                    .TextExportMode = TextExportMode,
                    .Encoding = CType(Me.Encoding.Clone, System.Text.Encoding)
                    }
        Clone = Results
    End Function


    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class


Public Class ASCSV
    Private m_Enabled As Boolean
    Private m_Options As New CSVOptions
    Public FName As String

    Public Sub New()

    End Sub

    Public Function Clone() As ASCSV
        Dim Results As ASCSV

        ' MemberwiseClone copies Enabled and FName but still shares m_Options, so the next line
        ' replaces it with a separate copy.
        Results = MemberwiseClone()
        Results.Options = Results.Options.Clone
        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As CSVOptions
        Set(value As CSVOptions)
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
