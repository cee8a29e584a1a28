' Wraps the library's DOCX export settings in DOCXOptions and pairs them with an on/off flag and a
' file name in ASDOCX. Copying happens in two steps: ASDOCX.Clone copies its own fields, then
' swaps in the result of DOCXOptions.Clone, so the original and the copy never edit the same
' settings object.
Imports DevExpress.XtraPrinting

Public Class DOCXOptions
    Inherits DocxExportOptions

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Copies the flat DOCX settings one by one into a newly constructed instance. Any setting not
    ''' named here keeps the value the new instance starts with.
    ''' </summary>
    Public Function Clone() As DOCXOptions
        Dim Results As New DOCXOptions With
                {
                    .AllowFloatingPictures = AllowFloatingPictures,
                    .EmptyFirstPageHeaderFooter = EmptyFirstPageHeaderFooter,
                    .ExportMode = ExportMode,
                    .ExportPageBreaks = ExportPageBreaks,
                    .ExportWatermarks = ExportWatermarks,
                    .KeepRowHeight = KeepRowHeight
                    }

        Results.PageRange = PageRange
        Results.RasterizationResolution = RasterizationResolution
        Results.RasterizeImages = RasterizeImages
        Results.TableLayout = TableLayout

        ' The new instance already owns a DocumentOptions object, so the object is not replaced.
        ' Only its metadata fields are filled, from a clone of this instance's DocumentOptions.
        With DocumentOptions.Clone
            Results.DocumentOptions.Author = .Author
            Results.DocumentOptions.Category = .Category
            Results.DocumentOptions.Comments = .Comments
            Results.DocumentOptions.Keywords = .Keywords
            Results.DocumentOptions.Subject = .Subject
            Results.DocumentOptions.Title = .Title
        End With

        Clone = Results
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class


Public Class ASDOCX
    Private m_Enabled As Boolean
    Private m_Options As New DOCXOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function Clone() As ASDOCX
        Dim Results As ASDOCX

        ' The copy shares m_Options with the original until the next line replaces it.
        Results = MemberwiseClone()

        Results.Options = Results.Options.Clone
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
    Property Options As DOCXOptions
        Set(value As DOCXOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class
