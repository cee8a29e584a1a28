' Wraps the library's XLS and XLSX export settings and pairs each with an on/off flag and a file
' name in ASXLS and ASXLSX. Both options classes carry their own CustomXLSEncryptionOptions, whose
' Password is a plain string marked for masked display. Each Clone copies the document metadata,
' the encryption password and type, and the flat settings into a new instance, field by field. The
' wrappers' Clone methods swap in those copies, so edits to a copy stay out of the original.
' DecryptPasswords on each wrapper turns the stored workbook password into its decrypted form in
' place.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraPrinting

Public Class XLSOptions
    Inherits XlsExportOptions

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Fills a new XLSOptions rather than copying fields wholesale, so only the settings named
    ''' below carry over. All other settings keep the values a new instance starts with.
    ''' </summary>
    Public Function Clone() As XLSOptions
        Dim Results As New XLSOptions
        ' Metadata is read from a clone of this instance's DocumentOptions and written into the
        ' new instance's own DocumentOptions object.
        With DirectCast(Me.DocumentOptions.Clone, XlDocumentOptions)
            Results.DocumentOptions.Author = .Author
            Results.DocumentOptions.Application = .Application
            Results.DocumentOptions.Category = .Category
            Results.DocumentOptions.Comments = .Comments
            Results.DocumentOptions.Company = .Company
            Results.DocumentOptions.Subject = .Subject
            Results.DocumentOptions.Tags = .Tags
            Results.DocumentOptions.Title = .Title
        End With

        ' Reads this class's custom encryption options, so Password comes from
        ' m_EncryptionOptions.
        With Me.EncryptionOptions
            Results.EncryptionOptions.Password = .Password
            Results.EncryptionOptions.Type = .Type
        End With

        Results.ExportHyperlinks = ExportHyperlinks
        Results.ExportMode = ExportMode
        Results.FitToPrintedPageHeight = FitToPrintedPageHeight
        Results.FitToPrintedPageWidth = FitToPrintedPageWidth
        Results.IgnoreErrors = IgnoreErrors
        Results.PageRange = PageRange
        Results.RasterizationResolution = RasterizationResolution
        Results.RasterizeImages = RasterizeImages
        Results.RawDataMode = RawDataMode
        Results.RightToLeftDocument = RightToLeftDocument
        Results.SheetName = SheetName
        Results.ShowGridLines = ShowGridLines
        Results.Suppress256ColumnsWarning = Suppress256ColumnsWarning
        Results.Suppress65536RowsWarning = Suppress65536RowsWarning
        Results.TextExportMode = TextExportMode
        Results.WorkbookColorPaletteCompliance = WorkbookColorPaletteCompliance

        Clone = Results
    End Function

    ''' <summary>
    ''' Created with each instance, so EncryptionOptions is not Nothing unless a caller sets it that
    ''' way.
    ''' </summary>
    Private m_EncryptionOptions As New CustomXLSEncryptionOptions

    ''' <summary>
    ''' Browsable(False) hides this property from a property grid for XLS, while the XLSX class
    ''' below shows its counterpart. Through an XLSOptions reference, this property and its backing
    ''' field are what callers reach.
    ''' </summary>
    <DisplayName("EncryptionOptions")>
    <Browsable(False)>
    Property EncryptionOptions As CustomXLSEncryptionOptions
        Set(value As CustomXLSEncryptionOptions)
            Me.m_EncryptionOptions = value
        End Set
        Get
            EncryptionOptions = Me.m_EncryptionOptions
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class

Public Class ASXLS
    Private m_Enabled As Boolean
    Private m_Options As New XLSOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Decrypts the workbook password with AES.AES_Decrypt, keyed on the machine name, and stores
    ''' the result in place. An empty result leaves the stored password as it was. Clone copies this
    ''' string into the copy's own encryption options, so decrypting a clone leaves the original's
    ''' value untouched.
    ''' </summary>
    Public Sub DecryptPasswords()
        Dim P As String

        P = AES.AES_Decrypt(m_Options.EncryptionOptions.Password, Environment.MachineName)
        m_Options.EncryptionOptions.Password = If(P = "", m_Options.EncryptionOptions.Password, P)
    End Sub

    Public Function Clone() As ASXLS
        Dim Results As ASXLS

        ' MemberwiseClone copies Enabled and FName but still shares m_Options, so the next line
        ' gives the copy its own XLSOptions.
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
    Property Options As XLSOptions
        Set(value As XLSOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class


Public Class CustomXLSEncryptionOptions
    Inherits XlEncryptionOptions

    ''' <summary>
    ''' Starts as an empty string, so reading Password before it is set never gives Nothing.
    ''' PasswordPropertyText(True) below makes a property grid mask the value, and the Description
    ''' text is shown as its help.
    ''' </summary>
    Private m_Password As String = ""

    ' Declaration of a property with attributes.
    <System.ComponentModel.DescriptionAttribute("Specifies the password to open the file.")>
    <System.ComponentModel.PasswordPropertyTextAttribute(True)>
    Property Password() As String
        Get
            Password = Me.m_Password
        End Get
        Set(value As String)
            Me.m_Password = value
        End Set
    End Property

End Class


Public Class XLSXOptions
    Inherits XlsxExportOptionsEx


    Public Sub New()
        MyBase.new()
    End Sub


    ''' <summary>
    ''' Grid-style settings go through the object initializer, metadata and encryption through the
    ''' With blocks, and the remaining flat settings one by one. Any setting not named keeps the new
    ''' instance's starting value.
    ''' </summary>
    Public Function Clone() As XLSXOptions
        Dim Results As New XLSXOptions With
                {
                    .AllowBandHeaderCellMerge = AllowBandHeaderCellMerge,
                    .AllowCellMerge = AllowCellMerge,
                    .AllowCombinedBandAndColumnHeaderCellMerge = AllowCombinedBandAndColumnHeaderCellMerge,
                    .AllowConditionalFormatting = AllowConditionalFormatting,
                    .AllowConditionalFormattingGlyphs = AllowConditionalFormattingGlyphs,
                    .AllowFixedColumnHeaderPanel = AllowFixedColumnHeaderPanel,
                    .AllowFixedColumns = AllowFixedColumns,
                    .AllowGrouping = AllowGrouping,
                    .AllowHyperLinks = AllowHyperLinks,
                    .AllowLookupValues = AllowLookupValues,
                    .AllowSortingAndFiltering = AllowSortingAndFiltering,
                    .AllowSparklines = AllowSparklines,
                    .ApplyFormattingToEntireColumn = ApplyFormattingToEntireColumn,
                    .AutoCalcConditionalFormattingIconSetMinValue = AutoCalcConditionalFormattingIconSetMinValue,
                    .BandedLayoutMode = BandedLayoutMode,
                    .CalcTotalSummaryOnCompositeRange = CalcTotalSummaryOnCompositeRange
                    }

        With DirectCast(Me.DocumentOptions.Clone, XlDocumentOptions)
            Results.DocumentOptions.Author = .Author
            Results.DocumentOptions.Application = .Application
            Results.DocumentOptions.Category = .Category
            Results.DocumentOptions.Comments = .Comments
            Results.DocumentOptions.Company = .Company
            Results.DocumentOptions.Subject = .Subject
            Results.DocumentOptions.Tags = .Tags
            Results.DocumentOptions.Title = .Title
        End With

        ' Taken from this class's custom options, so the password travels with the copy as a plain
        ' string.
        With Me.EncryptionOptions
            Results.EncryptionOptions.Password = .Password
            Results.EncryptionOptions.Type = .Type
        End With

        Results.ExportHyperlinks = ExportHyperlinks
        Results.ExportMode = ExportMode
        ' Assigns through the shadowing ExportType below, which stores into the base property.
        Results.ExportType = ExportType
        Results.FitToPrintedPageHeight = FitToPrintedPageHeight
        Results.FitToPrintedPageWidth = FitToPrintedPageWidth
        Results.GroupState = GroupState
        Results.IgnoreErrors = IgnoreErrors
        Results.LayoutMode = LayoutMode
        Results.PageRange = PageRange
        Results.RasterizationResolution = RasterizationResolution
        Results.RasterizeImages = RasterizeImages
        Results.RawDataMode = RawDataMode
        Results.RightToLeftDocument = RightToLeftDocument
        Results.SheetName = SheetName
        Results.ShowBandHeaders = ShowBandHeaders
        Results.ShowColumnHeaders = ShowColumnHeaders
        Results.ShowGridLines = ShowGridLines
        Results.ShowGroupSummaries = ShowGroupSummaries
        Results.ShowPageTitle = ShowPageTitle
        Results.ShowTotalSummaries = ShowTotalSummaries
        Results.SummaryCountBlankCells = SummaryCountBlankCells
        Results.SuppressEmptyStrings = SuppressEmptyStrings
        Results.SuppressHyperlinkMaxCountWarning = SuppressHyperlinkMaxCountWarning
        Results.SuppressMaxColumnsWarning = SuppressMaxColumnsWarning
        Results.SuppressMaxRowsWarning = SuppressMaxRowsWarning
        Results.UnboundExpressionExportMode = UnboundExpressionExportMode
        Results.TextExportMode = TextExportMode

        Clone = Results
    End Function


    ''' <summary>
    ''' Each XLSXOptions owns a separate instance, created along with the object.
    ''' </summary>
    Private m_EncryptionOptions As New CustomXLSEncryptionOptions

    ''' <summary>
    ''' Unlike the XLS class, this property has no Browsable(False), so a property grid lists it.
    ''' </summary>
    <DisplayName("EncryptionOptions")>
    Property EncryptionOptions As CustomXLSEncryptionOptions
        Set(value As CustomXLSEncryptionOptions)
            Me.m_EncryptionOptions = value
        End Set
        Get
            EncryptionOptions = Me.m_EncryptionOptions
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Re-declares ExportType with the GlobalVars.ExExportTypes type converter attached. Get and
    ''' set pass straight through to the base property, so no separate value is kept.
    ''' </summary>
    <TypeConverter(GetType(GlobalVars.ExExportTypes))>
    Public Shadows Property ExportType As DevExpress.Export.ExportType
        Get
            Return MyBase.ExportType
        End Get
        Set(Value As DevExpress.Export.ExportType)
            MyBase.ExportType = Value
        End Set
    End Property


End Class

Public Class ASXLSX
    Private m_Enabled As Boolean
    Private m_Options As New XLSXOptions
    Public FName As String

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Decrypts the stored workbook password in place, as ASXLS does, keyed on the machine name.
    ''' The old value is kept when the result is empty.
    ''' </summary>
    Public Sub DecryptPasswords()
        Dim P As String

        P = AES.AES_Decrypt(m_Options.EncryptionOptions.Password, Environment.MachineName)
        m_Options.EncryptionOptions.Password = If(P = "", m_Options.EncryptionOptions.Password, P)
    End Sub

    Public Function Clone() As ASXLSX
        Dim Results As ASXLSX

        ' The copy shares m_Options until the next line swaps in a separate XLSXOptions.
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

    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid unfold Options into its individual settings.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Property Options As XLSXOptions
        Set(value As XLSXOptions)
            Me.m_Options = value
        End Set
        Get
            Options = Me.m_Options
        End Get
    End Property

End Class
