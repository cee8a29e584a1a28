' Holds the DOCX export settings: an on/off flag, a public output name and a DOCXOptions object
' built on the library's DocxExportOptions. ASDOCX.Clone copies the holder and then swaps in a
' DOCXOptions copy. DOCXOptions.Clone builds that copy from the values of a base-class clone.
Imports System.ComponentModel
Imports DevExpress.XtraPrinting
Namespace VDM
Public Class ASDOCX
    Private _EnabledProp As Boolean
    Private _Options As DOCXOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.DOCXOptions
    End Sub
    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Shallow copy first, then a separate Options, so edits to one holder's options do not reach
    ''' the other. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASDOCX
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
    Public Property Options() As DOCXOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As DOCXOptions)
            Me._Options = Value
        End Set
    End Property


End Class
Public Class DOCXOptions
    Inherits DocxExportOptions
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Most values are read from a copy made by the base Clone. EmptyFirstPageHeaderFooter,
    ''' ExportPageBreaks and KeepRowHeight are read straight from this instance, which gives the
    ''' same values. Document fields come from a further clone of DocumentOptions and are written
    ''' into R's own DocumentOptions. Settings that are not listed keep R's defaults.
    ''' </summary>
    Public Overloads Function Clone() As DOCXOptions
        Dim R As DOCXOptions = New DOCXOptions
        With MyBase.Clone
            R.AllowFloatingPictures = .AllowFloatingPictures
            R.EmptyFirstPageHeaderFooter = Me.EmptyFirstPageHeaderFooter
            R.ExportMode = .ExportMode
            R.ExportPageBreaks = Me.ExportPageBreaks
            R.ExportWatermarks = .ExportWatermarks
            R.KeepRowHeight = Me.KeepRowHeight
            R.PageRange = .PageRange
            R.RasterizationResolution = .RasterizationResolution
            R.RasterizeImages = .RasterizeImages
            R.TableLayout = .TableLayout
            With .DocumentOptions.Clone
                R.DocumentOptions.Author = .Author
                R.DocumentOptions.Category = .Category
                R.DocumentOptions.Comments = .Comments
                R.DocumentOptions.Keywords = .Keywords
                R.DocumentOptions.Subject = .Subject
                R.DocumentOptions.Title = .Title
            End With
        End With

        Return R
    End Function

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
End Namespace
