' Holds the XLSX export settings: an on/off flag, a public output name and an XLSXOptions object
' built on the library's XlsxExportOptionsEx. XLSXOptions adds its own CustomXLSEncryptionOptions
' and an ExportType backed by a private field. DecryptPasswords rewrites the encryption password
' in place with VDM.Crypto.Decrypt, keyed by the machine name. Clone copies the holder, and
' XLSXOptions.Clone builds its options copy one setting at a time.
Option Compare Text
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraPrinting.Localization
Namespace VDM
Public Class ASXLSX
    Private _EnabledProp As Boolean
    Private _Options As XLSXOptions

    Public FName As String

    Public Sub New()
        _Options = New VDM.XLSXOptions

    End Sub

    ''' <summary>
    ''' Keeps the stored password when Decrypt returns "" or Nothing (Visual Basic treats Nothing =
    ''' "" as True). Otherwise it overwrites the password with the decrypted text, so a second call
    ''' would decrypt that result again.
    ''' </summary>
    Public Sub DecryptPasswords()
        Dim MyDecodedUser As String = VDM.Crypto.Decrypt(Me._Options.EncryptionOptions.Password, System.Environment.MachineName)

        Me._Options.EncryptionOptions.Password = If(MyDecodedUser = "", Me._Options.EncryptionOptions.Password, MyDecodedUser)

    End Sub

    ''' <summary>
    ''' The second step gives the copy its own options. Without it, decrypting passwords on one
    ''' holder would change the other's. A Nothing Options throws.
    ''' </summary>
    Public Function Clone() As ASXLSX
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
    Public Property Options() As XLSXOptions
        Get
            Return Me._Options
        End Get

        Set(ByVal Value As XLSXOptions)
            Me._Options = Value
        End Set
    End Property
End Class

Public Class XLSXOptions
    Inherits XlsxExportOptionsEx
    Private _EncryptionOptions As CustomXLSEncryptionOptions
    ''' <summary>
    ''' The backing store for ExportType here, separate from any value the base class keeps.
    ''' </summary>
    Private _ExportTypeProp As DevExpress.Export.ExportType
    Public Sub New()
        MyBase.New()
        _EncryptionOptions = New CustomXLSEncryptionOptions

    End Sub

    ''' <summary>
    ''' Builds a new instance and copies each listed setting. The merge, formatting, layout, summary
    ''' and warning flags are taken directly, document fields come from a clone of DocumentOptions,
    ''' and the password and type come from this class's own encryption options. A setting missing
    ''' from the list silently falls back to R's default, so it has to be added here when new
    ''' options matter.
    ''' </summary>
    Public Overloads Function Clone() As XLSXOptions
        Dim R As XLSXOptions = New XLSXOptions
        With Me
            R.AllowBandHeaderCellMerge = .AllowBandHeaderCellMerge
            R.AllowCellMerge = .AllowCellMerge
            R.AllowCombinedBandAndColumnHeaderCellMerge = .AllowCombinedBandAndColumnHeaderCellMerge
            R.AllowConditionalFormatting = .AllowConditionalFormatting
            R.AllowConditionalFormattingGlyphs = .AllowConditionalFormattingGlyphs
            R.AllowFixedColumnHeaderPanel = .AllowFixedColumnHeaderPanel
            R.AllowFixedColumns = .AllowFixedColumns
            R.AllowGrouping = .AllowGrouping
            R.AllowHyperLinks = .AllowHyperLinks
            R.AllowLookupValues = .AllowLookupValues
            R.AllowSortingAndFiltering = .AllowSortingAndFiltering
            R.AllowSparklines = .AllowSparklines
            R.ApplyFormattingToEntireColumn = .ApplyFormattingToEntireColumn
            R.AutoCalcConditionalFormattingIconSetMinValue = .AutoCalcConditionalFormattingIconSetMinValue
            R.BandedLayoutMode = .BandedLayoutMode
            R.CalcTotalSummaryOnCompositeRange = .CalcTotalSummaryOnCompositeRange
            With .DocumentOptions.Clone
                R.DocumentOptions.Author = .Author
                R.DocumentOptions.Application = .Application
                R.DocumentOptions.Category = .Category
                R.DocumentOptions.Comments = .Comments
                R.DocumentOptions.Company = .Company
                R.DocumentOptions.Subject = .Subject
                R.DocumentOptions.Tags = .Tags
                R.DocumentOptions.Title = .Title
            End With
            With .EncryptionOptions
                R.EncryptionOptions.Password = EncryptionOptions.Password
                R.EncryptionOptions.Type = EncryptionOptions.Type
            End With
            R.ExportHyperlinks = .ExportHyperlinks
            R.ExportMode = .ExportMode
            ' Reads and writes this class's own ExportType field, not the base class's.
            R.ExportType = .ExportType
            R.FitToPrintedPageHeight = .FitToPrintedPageHeight
            R.FitToPrintedPageWidth = .FitToPrintedPageWidth
            R.GroupState = .GroupState
            R.IgnoreErrors = .IgnoreErrors
            R.LayoutMode = .LayoutMode
            R.PageRange = .PageRange
            R.RasterizationResolution = .RasterizationResolution
            R.RasterizeImages = .RasterizeImages
            R.RawDataMode = .RawDataMode
            R.RightToLeftDocument = .RightToLeftDocument
            R.SheetName = .SheetName
            R.ShowBandHeaders = .ShowBandHeaders
            R.ShowColumnHeaders = .ShowColumnHeaders
            R.ShowGridLines = .ShowGridLines
            R.ShowGroupSummaries = .ShowGroupSummaries
            R.ShowPageTitle = .ShowPageTitle
            R.ShowTotalSummaries = .ShowTotalSummaries
            R.SummaryCountBlankCells = .SummaryCountBlankCells
            R.SuppressEmptyStrings = .SuppressEmptyStrings
            R.SuppressHyperlinkMaxCountWarning = .SuppressHyperlinkMaxCountWarning
            R.SuppressMaxColumnsWarning = .SuppressMaxColumnsWarning
            R.SuppressMaxRowsWarning = .SuppressMaxRowsWarning
            R.UnboundExpressionExportMode = .UnboundExpressionExportMode
            R.TextExportMode = .TextExportMode
        End With
        Return R
    End Function


    ''' <summary>
    ''' Hides the base EncryptionOptions by name and signature. Unlike the XLS version, it carries
    ''' no Browsable(False), so a property grid may show it.
    ''' </summary>
    <DisplayName("EncryptionOptions")> Public Overloads Property EncryptionOptions() As CustomXLSEncryptionOptions
        Get
            Return Me._EncryptionOptions
        End Get

        Set(ByVal Value As CustomXLSEncryptionOptions)
            Me._EncryptionOptions = Value
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return ""
    End Function
    ''' <summary>
    ''' The property grid uses ExExportTypes to convert this value to and from text.
    ''' </summary>
    <TypeConverter(GetType(ExExportTypes))>
    Public Property ExportType() As DevExpress.Export.ExportType
        Get
            Return Me._ExportTypeProp
        End Get

        Set(ByVal Value As DevExpress.Export.ExportType)
            Me._ExportTypeProp = Value
        End Set
    End Property

End Class
End Namespace
