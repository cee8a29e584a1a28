' Turns delimited settings strings into configured export objects for XLSX, XLS, CSV, DOCX, HTML,
' image and MHT output. Each routine splits its string on Parameter_Field_Separator and assigns
' the fields strictly by position, so each settings string has to keep the field order its routine
' reads. The XLSX reader uses one of two field layouts, chosen by comparing mVersion with a fixed
' version. Separate subs add document properties and encryption to an XLSX or XLS object that
' already exists, such as one returned by the matching Export function. Apart from the objects
' passed in, mVersion is the only state these routines read.
Option Compare Text

Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Reporting
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Net.Mail

Namespace VDM
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' Chooses which XLSX field layout GetPrinterSetting_SchedulerId_32_Export expects.
    ''' System.Version compares component by component, so 2020.10.1 itself still takes the shorter
    ''' layout.
    ''' </summary>
    Private mVersion As System.Version

    ''' <summary>
    ''' Builds a new ASXLSX from one settings string. Booleans come through CBool, enums through
    ''' CType on the field text, and text fields are copied as they are. A string with too few
    ''' fields throws IndexOutOfRangeException, and any fields past the last index read are ignored.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_32_Export(ExportString As String) As ASXLSX

        Dim objExport As New ASXLSX
        ' Split keeps empty fields, so two separators in a row still take up one position. For
        ' example, "True||1" gives three fields, and the middle one is an empty string.
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        ' Versions up to and including 2020.10.1 use the 14-field layout (indexes 0 to 13). Later
        ' versions use the 43-field layout, where ExportHyperlinks moves from index 1 to 16 and
        ' SheetName moves from 11 to 29.
        If mVersion <= New System.Version(2020, 10, 01) Then
            'Standard properties
            objExport.Enabled = CBool(FieldArray(0))
            objExport.Options.ExportHyperlinks = CBool(FieldArray(1))
            ' In Visual Basic, CType from a string to an enum goes through a numeric conversion,
            ' so enum fields must hold the member's number as text, such as "0", and not its name.
            objExport.Options.ExportMode = CType(FieldArray(2), XlsxExportMode)
            objExport.Options.FitToPrintedPageHeight = CBool(FieldArray(3))
            objExport.Options.FitToPrintedPageWidth = CBool(FieldArray(4))
            objExport.Options.IgnoreErrors = CType(FieldArray(5), XlIgnoreErrors)
            objExport.Options.PageRange = FieldArray(6)
            ' CInt rounds to the nearest even integer, so "150.5" becomes 150. Text that is not
            ' numeric throws InvalidCastException.
            objExport.Options.RasterizationResolution = CInt(FieldArray(7))
            objExport.Options.RasterizeImages = CBool(FieldArray(8))
            objExport.Options.RawDataMode = CBool(FieldArray(9))
            objExport.Options.RightToLeftDocument = CType(FieldArray(10), DevExpress.Utils.DefaultBoolean)
            objExport.Options.SheetName = FieldArray(11)
            objExport.Options.ShowGridLines = CBool(FieldArray(12))
            objExport.Options.TextExportMode = CType(FieldArray(13), TextExportMode)

        Else

            'Standard properties
            objExport.Enabled = CBool(FieldArray(0))
            ' In the newer layout, fields 1 to 14 hold the grid-style Allow and layout options
            ' that the shorter layout does not have.
            objExport.Options.AllowBandHeaderCellMerge = CType(FieldArray(1), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowCellMerge = CType(FieldArray(2), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowCombinedBandAndColumnHeaderCellMerge = CType(FieldArray(3), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowConditionalFormatting = CType(FieldArray(4), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowFixedColumnHeaderPanel = CType(FieldArray(5), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowFixedColumns = CType(FieldArray(6), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowGrouping = CType(FieldArray(7), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowHyperLinks = CType(FieldArray(8), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowLookupValues = CType(FieldArray(9), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowSortingAndFiltering = CType(FieldArray(10), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AllowSparklines = CType(FieldArray(11), DevExpress.Utils.DefaultBoolean)
            objExport.Options.ApplyFormattingToEntireColumn = CType(FieldArray(12), DevExpress.Utils.DefaultBoolean)
            objExport.Options.AutoCalcConditionalFormattingIconSetMinValue = CType(FieldArray(13), DevExpress.Utils.DefaultBoolean)
            objExport.Options.BandedLayoutMode = CType(FieldArray(14), DevExpress.Export.BandedLayoutMode)
            objExport.Options.CalcTotalSummaryOnCompositeRange = CBool(FieldArray(15))
            objExport.Options.ExportHyperlinks = CBool(FieldArray(16))
            objExport.Options.ExportMode = CType(FieldArray(17), XlsxExportMode)
            objExport.Options.ExportType = CType(FieldArray(18), DevExpress.Export.ExportType)
            objExport.Options.FitToPrintedPageHeight = CBool(FieldArray(19))
            objExport.Options.FitToPrintedPageWidth = CBool(FieldArray(20))
            objExport.Options.GroupState = CType(FieldArray(21), DevExpress.Export.GroupState)
            objExport.Options.IgnoreErrors = CType(FieldArray(22), XlIgnoreErrors)
            objExport.Options.LayoutMode = CType(FieldArray(23), DevExpress.Export.LayoutMode)
            ' PageRange is copied as raw text, so an empty field leaves an empty range string.
            objExport.Options.PageRange = FieldArray(24)
            objExport.Options.RasterizationResolution = CInt(FieldArray(25))
            objExport.Options.RasterizeImages = CBool(FieldArray(26))
            objExport.Options.RawDataMode = CBool(FieldArray(27))
            objExport.Options.RightToLeftDocument = CType(FieldArray(28), DevExpress.Utils.DefaultBoolean)
            objExport.Options.SheetName = FieldArray(29)
            objExport.Options.ShowBandHeaders = CType(FieldArray(30), DevExpress.Utils.DefaultBoolean)
            objExport.Options.ShowColumnHeaders = CType(FieldArray(31), DevExpress.Utils.DefaultBoolean)
            objExport.Options.ShowGridLines = CBool(FieldArray(32))
            objExport.Options.ShowGroupSummaries = CType(FieldArray(33), DevExpress.Utils.DefaultBoolean)
            objExport.Options.ShowPageTitle = CType(FieldArray(34), DevExpress.Utils.DefaultBoolean)
            objExport.Options.ShowTotalSummaries = CType(FieldArray(35), DevExpress.Utils.DefaultBoolean)
            objExport.Options.SummaryCountBlankCells = CBool(FieldArray(36))
            objExport.Options.SuppressEmptyStrings = CBool(FieldArray(37))
            objExport.Options.SuppressHyperlinkMaxCountWarning = CBool(FieldArray(38))
            objExport.Options.SuppressMaxColumnsWarning = CBool(FieldArray(39))
            objExport.Options.SuppressMaxRowsWarning = CBool(FieldArray(40))
            objExport.Options.TextExportMode = CType(FieldArray(41), DevExpress.XtraPrinting.TextExportMode)
            objExport.Options.UnboundExpressionExportMode = CType(FieldArray(42), DevExpress.Export.UnboundExpressionExportMode)
        End If

        Return objExport

    End Function
    ''' <summary>
    ''' Sets the eight document properties, from Application to Title, on an existing ASXLSX. The
    ''' object is changed in place and is not returned, so the caller has to hold on to the object
    ''' it passes in.
    ''' </summary>
    Private Sub GetPrinterSetting_SchedulerId_32_PrinterSettings(ByVal objSetting As ASXLSX, ExportString As String)

        ' Field order is Application, Author, Category, Comments, Company, Subject, Tags, Title.
        ' Fewer than eight fields throws before any later property is set, but properties already
        ' assigned stay assigned.
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)
        objSetting.Options.DocumentOptions.Application = FieldArray(0)
        objSetting.Options.DocumentOptions.Author = FieldArray(1)
        objSetting.Options.DocumentOptions.Category = FieldArray(2)
        objSetting.Options.DocumentOptions.Comments = FieldArray(3)
        objSetting.Options.DocumentOptions.Company = FieldArray(4)
        objSetting.Options.DocumentOptions.Subject = FieldArray(5)
        objSetting.Options.DocumentOptions.Tags = FieldArray(6)
        objSetting.Options.DocumentOptions.Title = FieldArray(7)

    End Sub

    ''' <summary>
    ''' Applies the workbook encryption settings to an existing ASXLSX. Field 0 is the password and
    ''' field 1 is the numeric encryption type.
    ''' </summary>
    Private Sub GetPrinterSetting_SchedulerId_32_Security(ByVal objSetting As ASXLSX, ExportString As String)
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        objSetting.Options.EncryptionOptions.Password = FieldArray(0)
        objSetting.Options.EncryptionOptions.Type = CType(FieldArray(1), XlEncryptionType)
        ' Runs only after both encryption fields have been assigned, so DecryptPasswords works on
        ' the password value just set from field 0.
        objSetting.DecryptPasswords()

    End Sub

    ''' <summary>
    ''' Builds an ASXLS from a 17-field string. Its layout matches the older XLSX layout up to
    ''' ShowGridLines, then adds the two row and column warning flags and the palette compliance
    ''' setting at indexes 13 to 16.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_33_Export(ExportString As String) As ASXLS

        Dim objExport As New ASXLS
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        'Standard properties
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.ExportHyperlinks = CBool(FieldArray(1))
        objExport.Options.ExportMode = CType(FieldArray(2), XlsExportMode)
        objExport.Options.FitToPrintedPageHeight = CBool(FieldArray(3))
        objExport.Options.FitToPrintedPageWidth = CBool(FieldArray(4))
        objExport.Options.IgnoreErrors = CType(FieldArray(5), XlIgnoreErrors)
        objExport.Options.PageRange = FieldArray(6)
        objExport.Options.RasterizationResolution = CInt(FieldArray(7))
        objExport.Options.RasterizeImages = CBool(FieldArray(8))
        objExport.Options.RawDataMode = CBool(FieldArray(9))
        objExport.Options.RightToLeftDocument = CType(FieldArray(10), DevExpress.Utils.DefaultBoolean)
        objExport.Options.SheetName = FieldArray(11)
        objExport.Options.ShowGridLines = CBool(FieldArray(12))
        ' Index 13 holds the column warning flag and index 14 the row warning flag, which pushes
        ' TextExportMode to 15.
        objExport.Options.Suppress256ColumnsWarning = CBool(FieldArray(13))
        objExport.Options.Suppress65536RowsWarning = CBool(FieldArray(14))
        objExport.Options.TextExportMode = CType(FieldArray(15), TextExportMode)
        objExport.Options.WorkbookColorPaletteCompliance = CType(FieldArray(16), WorkbookColorPaletteCompliance)

        Return objExport

    End Function
    ''' <summary>
    ''' Uses the same eight-field document-property layout as the XLSX version, applied to an ASXLS
    ''' in place.
    ''' </summary>
    Private Sub GetPrinterSetting_SchedulerId_33_PrinterSettings(ByVal objSetting As ASXLS, ExportString As String)

        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)
        objSetting.Options.DocumentOptions.Application = FieldArray(0)
        objSetting.Options.DocumentOptions.Author = FieldArray(1)
        objSetting.Options.DocumentOptions.Category = FieldArray(2)
        objSetting.Options.DocumentOptions.Comments = FieldArray(3)
        objSetting.Options.DocumentOptions.Company = FieldArray(4)
        objSetting.Options.DocumentOptions.Subject = FieldArray(5)
        objSetting.Options.DocumentOptions.Tags = FieldArray(6)
        objSetting.Options.DocumentOptions.Title = FieldArray(7)

    End Sub

    ''' <summary>
    ''' Uses the same two-field password-and-type layout as the XLSX security routine, and also
    ''' calls DecryptPasswords after both fields are set.
    ''' </summary>
    Private Sub GetPrinterSetting_SchedulerId_33_Security(ByVal objSetting As ASXLS, ExportString As String)
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        objSetting.Options.EncryptionOptions.Password = FieldArray(0)
        objSetting.Options.EncryptionOptions.Type = CType(FieldArray(1), XlEncryptionType)
        objSetting.DecryptPasswords()

    End Sub

    ''' <summary>
    ''' Builds an ASCSV from six fields: Enabled, QuoteStringsWithSeparators, Separator,
    ''' SkipEmptyColumns, SkipEmptyRows and TextExportMode.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_34_Export(ExportString As String) As ASCSV

        Dim objExport As New ASCSV
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        'Standard properties
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.QuoteStringsWithSeparators = CBool(FieldArray(1))
        ' Chr(92) is a backslash, so every literal two-character "\t" in the stored text becomes a
        ' real tab. For example, "\t" gives a tab separator, while ";" passes through unchanged.
        objExport.Options.Separator = FieldArray(2).Replace(Chr(92) & "t", vbTab)
        objExport.Options.SkipEmptyColumns = CBool(FieldArray(3))
        objExport.Options.SkipEmptyRows = CBool(FieldArray(4))
        objExport.Options.TextExportMode = CType(FieldArray(5), TextExportMode)

        Return objExport

    End Function

    ''' <summary>
    ''' Builds an ASDOCX from eleven fields. ExportMode at index 3 must be numeric text, and
    ''' PageRange at index 7 is copied as it is.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_36_Export(ExportString As String) As ASDOCX

        Dim objExport As New ASDOCX
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        'Standard properties
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.AllowFloatingPictures = CBool(FieldArray(1))
        objExport.Options.EmptyFirstPageHeaderFooter = CBool(FieldArray(2))
        objExport.Options.ExportMode = CType(FieldArray(3), DocxExportMode)
        objExport.Options.ExportPageBreaks = CBool(FieldArray(4))
        objExport.Options.ExportWatermarks = CBool(FieldArray(5))
        objExport.Options.KeepRowHeight = CBool(FieldArray(6))
        objExport.Options.PageRange = FieldArray(7)
        objExport.Options.RasterizationResolution = CInt(FieldArray(8))
        objExport.Options.RasterizeImages = CBool(FieldArray(9))
        objExport.Options.TableLayout = CBool(FieldArray(10))

        Return objExport

    End Function

    ''' <summary>
    ''' Builds an ASHTML from fifteen fields. CharacterSet, PageRange and Title are copied as text,
    ''' and every other field is converted.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_37_Export(ExportString As String) As ASHTML

        Dim objExport As New ASHTML
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        'Sandard Properties
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.AllowURLsWithJSContent = CBool(FieldArray(1))
        objExport.Options.CharacterSet = FieldArray(2)
        objExport.Options.EmbedImagesInHTML = CBool(FieldArray(3))
        objExport.Options.ExportMode = CType(FieldArray(4), HtmlExportMode)
        objExport.Options.ExportWatermarks = CBool(FieldArray(5))
        objExport.Options.InlineCss = CBool(FieldArray(6))
        ' Color.FromName looks the field up as a known color name such as "Black". A name it does
        ' not know gives a color with all four components at zero, not an exception.
        objExport.Options.PageBorderColor = Color.FromName(FieldArray(7))
        objExport.Options.PageBorderWidth = CInt(FieldArray(8))
        objExport.Options.PageRange = FieldArray(9)
        objExport.Options.RasterizationResolution = CInt(FieldArray(10))
        objExport.Options.RemoveSecondarySymbols = CBool(FieldArray(11))
        objExport.Options.TableLayout = CBool(FieldArray(12))
        objExport.Options.Title = FieldArray(13)
        objExport.Options.UseHRefHyperlinks = CBool(FieldArray(14))

        Return objExport

    End Function

    ''' <summary>
    ''' Builds an ASImage by reading the fields at indexes 0, 1 and 3 to 8, so the string needs at
    ''' least nine fields.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_38_Export(ExportString As String) As ASImage

        Dim objExport As New ASImage
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        'Standard properties
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.ExportMode = CType(FieldArray(1), ImageExportMode)
        ' The border color, border width and page range sit at indexes 3, 4 and 5, and Resolution
        ' at 6 is converted with CInt.
        objExport.Options.PageBorderColor = Color.FromName(FieldArray(3))
        objExport.Options.PageBorderWidth = CInt(FieldArray(4))
        objExport.Options.PageRange = FieldArray(5)
        objExport.Options.Resolution = CInt(FieldArray(6))
        objExport.Options.RetainBackgroundTransparency = CBool(FieldArray(7))
        objExport.Options.TextRenderingMode = CType(FieldArray(8), TextRenderingMode)

        Return objExport

    End Function

    ''' <summary>
    ''' Builds an ASMHT from fourteen fields. The layout is the HTML one without EmbedImagesInHTML,
    ''' so every field after CharacterSet sits one index lower than in the HTML reader.
    ''' </summary>
    Private Function GetPrinterSetting_SchedulerId_39_Export(ExportString As String) As ASMHT

        Dim objExport As New ASMHT
        Dim FieldArray() As String = Split(ExportString, Parameter_Field_Separator)

        ' No conversion here is wrapped in error handling, so a bad field throws out of this
        ' function, and the caller never gets a partly filled object.
        objExport.Enabled = CBool(FieldArray(0))
        objExport.Options.AllowURLsWithJSContent = CBool(FieldArray(1))
        objExport.Options.CharacterSet = FieldArray(2)
        objExport.Options.ExportMode = CType(FieldArray(3), DevExpress.XtraPrinting.HtmlExportMode)
        objExport.Options.ExportWatermarks = CBool(FieldArray(4))
        objExport.Options.InlineCss = CBool(FieldArray(5))
        objExport.Options.PageBorderColor = Color.FromName(FieldArray(6))
        objExport.Options.PageBorderWidth = CInt(FieldArray(7))
        objExport.Options.PageRange = FieldArray(8)
        objExport.Options.RasterizationResolution = CInt(FieldArray(9))
        objExport.Options.RemoveSecondarySymbols = CBool(FieldArray(10))
        objExport.Options.TableLayout = CBool(FieldArray(11))
        objExport.Options.Title = FieldArray(12)
        objExport.Options.UseHRefHyperlinks = CBool(FieldArray(13))

        Return objExport

    End Function

End Class
End Namespace
