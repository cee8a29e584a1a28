' Turns "||"-delimited setting strings into export option objects for XLSX, XLS, CSV, DOCX, HTML,
' image, MHT and PDF output. Each Read function splits its string, reads position 0 as the enabled
' flag and maps later positions onto the options object by fixed index, so the field order in a
' stored string must match the order of assignments here. The Document, Encryption and permission
' subs fill further sections of an object already built by the matching Read function, so they
' must run after it. CBool and CInt convert the values, so a missing field or unconvertible text
' throws instead of falling back to a default.
Option Compare Text
Imports DevExpress.Data
Imports DevExpress.XtraPrinting
Partial Public Class SchedulerExecution


    Private Function ReadXLSX(ByVal XLSXSettings As String) As ASXLSX

        Dim RetVal As ASXLSX = New ASXLSX

        ' Split on "||" means a value that itself contains "||" shifts every later index. An empty
        ' input gives a one-element array, so the first read past position 0 throws.
        Dim HTML = Split(XLSXSettings, "||")

        If Version <= New System.Version("10.0.18.0") Then

            'If 10.0.18.0 or less then only previously supported options are here

            RetVal.Enabled = HTML(0)

            RetVal.Options.ExportHyperlinks = CBool(HTML(1))
            ' Enum-typed options are stored as integer codes and assigned through CInt, relying on
            ' implicit conversion to the enum type.
            RetVal.Options.ExportMode = CInt(HTML(2))
            RetVal.Options.FitToPrintedPageHeight = CBool(HTML(3))
            RetVal.Options.FitToPrintedPageWidth = CBool(HTML(4))
            RetVal.Options.IgnoreErrors = CInt(HTML(5))

            ' PageRange is copied as raw text with no conversion, so an empty field passes through
            ' unchanged.
            RetVal.Options.PageRange = HTML(6)
            RetVal.Options.RasterizationResolution = CInt(HTML(7))
            RetVal.Options.RasterizeImages = CBool(HTML(8))
            RetVal.Options.RawDataMode = CBool(HTML(9))
            RetVal.Options.RightToLeftDocument = CInt(HTML(10))
            RetVal.Options.SheetName = HTML(11)
            RetVal.Options.ShowGridLines = CBool(HTML(12))
            RetVal.Options.TextExportMode = CInt(HTML(13))

        Else

            ' In the newer layout the Allow*, Show* and similar three-state options are stored as
            ' integer codes and go through CInt, while plain flags such as ExportHyperlinks at
            ' position 16 still use CBool.
            RetVal.Enabled = HTML(0)

            RetVal.Options.AllowBandHeaderCellMerge = CInt(HTML(1))
            RetVal.Options.AllowCellMerge = CInt(HTML(2))
            RetVal.Options.AllowCombinedBandAndColumnHeaderCellMerge = CInt(HTML(3))
            RetVal.Options.AllowConditionalFormatting = CInt(HTML(4))
            RetVal.Options.AllowFixedColumnHeaderPanel = CInt(HTML(5))
            RetVal.Options.AllowFixedColumns = CInt(HTML(6))
            RetVal.Options.AllowGrouping = CInt(HTML(7))
            RetVal.Options.AllowHyperLinks = CInt(HTML(8))
            RetVal.Options.AllowLookupValues = CInt(HTML(9))
            RetVal.Options.AllowSortingAndFiltering = CInt(HTML(10))
            RetVal.Options.AllowSparklines = CInt(HTML(11))
            RetVal.Options.ApplyFormattingToEntireColumn = CInt(HTML(12))
            RetVal.Options.AutoCalcConditionalFormattingIconSetMinValue = CInt(HTML(13))
            RetVal.Options.BandedLayoutMode = CInt(HTML(14))
            RetVal.Options.CalcTotalSummaryOnCompositeRange = CBool(HTML(15))
            RetVal.Options.ExportHyperlinks = CBool(HTML(16))
            RetVal.Options.ExportMode = CInt(HTML(17))
            RetVal.Options.ExportType = CInt(HTML(18))
            RetVal.Options.FitToPrintedPageHeight = CBool(HTML(19))
            RetVal.Options.FitToPrintedPageWidth = CBool(HTML(20))
            RetVal.Options.GroupState = CInt(HTML(21))
            RetVal.Options.IgnoreErrors = CInt(HTML(22))
            RetVal.Options.LayoutMode = CInt(HTML(23))

            RetVal.Options.PageRange = HTML(24)
            RetVal.Options.RasterizationResolution = CInt(HTML(25))
            RetVal.Options.RasterizeImages = CBool(HTML(26))
            RetVal.Options.RawDataMode = CBool(HTML(27))
            RetVal.Options.RightToLeftDocument = CInt(HTML(28))
            RetVal.Options.SheetName = HTML(29)
            RetVal.Options.ShowBandHeaders = CInt(HTML(30))
            RetVal.Options.ShowColumnHeaders = CInt(HTML(31))
            RetVal.Options.ShowGridLines = CBool(HTML(32))
            RetVal.Options.ShowGroupSummaries = CInt(HTML(33))
            RetVal.Options.ShowPageTitle = CInt(HTML(34))
            RetVal.Options.ShowTotalSummaries = CInt(HTML(35))
            RetVal.Options.SummaryCountBlankCells = CBool(HTML(36))
            RetVal.Options.SuppressEmptyStrings = CBool(HTML(37))
            RetVal.Options.SuppressHyperlinkMaxCountWarning = CBool(HTML(38))
            RetVal.Options.SuppressMaxColumnsWarning = CBool(HTML(39))
            RetVal.Options.SuppressMaxRowsWarning = CBool(HTML(40))
            RetVal.Options.TextExportMode = CInt(HTML(41))
            RetVal.Options.UnboundExpressionExportMode = CInt(HTML(42))

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Expects eight text fields in a fixed order, from Application to Title. No conversion is
    ''' done, so only a string with fewer than eight fields fails, with an index error.
    ''' </summary>
    Private Sub ReadXLSXDocument(ByVal Options As ASXLSX, ByVal XLSXDocument As String)

        Dim HTML = Split(XLSXDocument, "||")

        Options.Options.DocumentOptions.Application = HTML(0)
        Options.Options.DocumentOptions.Author = HTML(1)
        Options.Options.DocumentOptions.Category = HTML(2)
        Options.Options.DocumentOptions.Comments = HTML(3)
        Options.Options.DocumentOptions.Company = HTML(4)
        Options.Options.DocumentOptions.Subject = HTML(5)
        Options.Options.DocumentOptions.Tags = HTML(6)
        Options.Options.DocumentOptions.Title = HTML(7)

    End Sub

    ''' <summary>
    ''' Position 0 is the password and position 1 the encryption type code. DecryptPasswords is
    ''' called only after the password is assigned, so it works on the value read here.
    ''' </summary>
    Private Sub ReadXLSXEncryption(ByVal Options As ASXLSX, ByVal XLSXEncryption As String)

        Dim HTML = Split(XLSXEncryption, "||")

        Options.Options.EncryptionOptions.Password = HTML(0)
        Options.Options.EncryptionOptions.Type = CInt(HTML(1))

        Options.DecryptPasswords()

    End Sub

    ''' <summary>
    ''' XLS has a single 17-field layout with no Version branch. It matches the older XLSX layout
    ''' through position 12, then adds the two XLS-specific warning flags at 13 and 14, which moves
    ''' TextExportMode to 15 and the palette setting to 16.
    ''' </summary>
    Private Function ReadXLS(ByVal XLSXSettings As String) As ASXLS

        Dim RetVal As ASXLS = New ASXLS

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.ExportHyperlinks = CBool(HTML(1))
        RetVal.Options.ExportMode = CInt(HTML(2))
        RetVal.Options.FitToPrintedPageHeight = CBool(HTML(3))
        RetVal.Options.FitToPrintedPageWidth = CBool(HTML(4))
        RetVal.Options.IgnoreErrors = CInt(HTML(5))
        RetVal.Options.PageRange = HTML(6)
        RetVal.Options.RasterizationResolution = CInt(HTML(7))
        RetVal.Options.RasterizeImages = CBool(HTML(8))
        RetVal.Options.RawDataMode = CBool(HTML(9))
        RetVal.Options.RightToLeftDocument = CInt(HTML(10))
        RetVal.Options.SheetName = HTML(11)
        RetVal.Options.ShowGridLines = CBool(HTML(12))
        RetVal.Options.Suppress256ColumnsWarning = CBool(HTML(13))
        RetVal.Options.Suppress65536RowsWarning = CBool(HTML(14))

        RetVal.Options.TextExportMode = CInt(HTML(15))
        RetVal.Options.WorkbookColorPaletteCompliance = CInt(HTML(16))

        Return RetVal

    End Function

    ''' <summary>
    ''' Uses the same eight-field document layout as ReadXLSXDocument, applied to an XLS options
    ''' object.
    ''' </summary>
    Private Sub ReadXLSDocument(ByVal Options As ASXLS, ByVal XLSXDocument As String)

        Dim HTML = Split(XLSXDocument, "||")

        Options.Options.DocumentOptions.Application = HTML(0)
        Options.Options.DocumentOptions.Author = HTML(1)
        Options.Options.DocumentOptions.Category = HTML(2)
        Options.Options.DocumentOptions.Comments = HTML(3)
        Options.Options.DocumentOptions.Company = HTML(4)
        Options.Options.DocumentOptions.Subject = HTML(5)
        Options.Options.DocumentOptions.Tags = HTML(6)
        Options.Options.DocumentOptions.Title = HTML(7)

    End Sub

    ''' <summary>
    ''' Same two-field layout as ReadXLSXEncryption. DecryptPasswords again runs after the password
    ''' is assigned.
    ''' </summary>
    Private Sub ReadXLSEncryption(ByVal Options As ASXLS, ByVal XLSXEncryption As String)

        Dim HTML = Split(XLSXEncryption, "||")

        Options.Options.EncryptionOptions.Password = HTML(0)
        Options.Options.EncryptionOptions.Type = CInt(HTML(1))

        Options.DecryptPasswords()

    End Sub

    ''' <summary>
    ''' Expects six fields (0–5).
    ''' </summary>
    Private Function ReadCSV(ByVal XLSXSettings As String) As ASCSV

        Dim RetVal As ASCSV = New ASCSV

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.QuoteStringsWithSeparators = CBool(HTML(1))
        ' A literal pipe separator would collide with the "||" delimiter, so it is stored as the
        ' word PIPE and restored here. "PIPE" becomes "|", while "," or ";" pass through
        ' unchanged. String.Replace is case-sensitive, so "pipe" is kept as typed.
        RetVal.Options.Separator = HTML(2).Replace("PIPE", "|")
        RetVal.Options.SkipEmptyColumns = CBool(HTML(3))
        RetVal.Options.SkipEmptyRows = CBool(HTML(4))
        RetVal.Options.TextExportMode = CInt(HTML(5))

        Return RetVal

    End Function

    ''' <summary>
    ''' Expects eleven fields (0–10), with ExportMode at 3 and PageRange kept as text at 7.
    ''' </summary>
    Private Function ReadDOCX(ByVal XLSXSettings As String) As ASDOCX

        Dim RetVal As ASDOCX = New ASDOCX

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.AllowFloatingPictures = CBool(HTML(1))
        RetVal.Options.EmptyFirstPageHeaderFooter = CBool(HTML(2))
        RetVal.Options.ExportMode = CInt(HTML(3))
        RetVal.Options.ExportPageBreaks = CBool(HTML(4))
        RetVal.Options.ExportWatermarks = CBool(HTML(5))
        RetVal.Options.KeepRowHeight = CBool(HTML(6))
        RetVal.Options.PageRange = HTML(7)
        RetVal.Options.RasterizationResolution = CInt(HTML(8))
        RetVal.Options.RasterizeImages = CBool(HTML(9))
        RetVal.Options.TableLayout = CBool(HTML(10))

        Return RetVal

    End Function

    ''' <summary>
    ''' Exactly eight characters that parse as hexadecimal are read as a 32-bit ARGB value. For
    ''' example, "FFFF0000" parses to -65536, and FromArgb gives opaque red. Any other text goes to
    ''' Color.FromName, so "Red" works, but a six-digit "FF0000" is treated as a name rather than as
    ''' hex.
    ''' </summary>
    Private Shared Function ReadExportColor(ByVal value As String) As System.Drawing.Color
        Dim res As Integer
        Return If(value.Length = 8 AndAlso Int32.TryParse(value, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, res),
                  System.Drawing.Color.FromArgb(res),
                  System.Drawing.Color.FromName(value))
    End Function

    ''' <summary>
    ''' Expects fifteen fields (0–14). Position 7 is a border color decoded by ReadExportColor, and
    ''' Title at 13 is free text.
    ''' </summary>
    Private Function ReadHTML(ByVal XLSXSettings As String) As ASHTML

        Dim RetVal As ASHTML = New ASHTML

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.AllowURLsWithJSContent = CBool(HTML(1))
        RetVal.Options.CharacterSet = HTML(2)
        RetVal.Options.EmbedImagesInHTML = CBool(HTML(3))
        RetVal.Options.ExportMode = CInt(HTML(4))
        RetVal.Options.ExportWatermarks = CBool(HTML(5))
        RetVal.Options.InlineCss = CBool(HTML(6))
        RetVal.Options.PageBorderColor = ReadExportColor(HTML(7))
        RetVal.Options.PageBorderWidth = CInt(HTML(8))
        RetVal.Options.PageRange = HTML(9)
        RetVal.Options.RasterizationResolution = CInt(HTML(10))
        RetVal.Options.RemoveSecondarySymbols = CBool(HTML(11))
        RetVal.Options.TableLayout = CBool(HTML(12))
        RetVal.Options.Title = HTML(13)
        RetVal.Options.UseHRefHyperlinks = CBool(HTML(14))

        Return RetVal

    End Function

    ''' <summary>
    ''' Position 2 names a System.Drawing image format rather than holding a number, so it is
    ''' resolved by reflection instead of CInt.
    ''' </summary>
    Private Function ReadImage(ByVal XLSXSettings As String) As ASImage

        Dim RetVal As ASImage = New ASImage

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.ExportMode = CInt(HTML(1))

        ' Looks up a public static property on ImageFormat by name, ignoring case, so "png"
        ' matches ImageFormat.Png.
        Dim Property1 As System.Reflection.PropertyInfo = GetType(System.Drawing.Imaging.ImageFormat).GetProperty(HTML(2), System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static)
        ' If the name matches nothing, or matches a property of another type, Format is left at
        ' whatever ASImage starts with and no error is raised.
        If Property1 IsNot Nothing AndAlso Property1.PropertyType Is GetType(System.Drawing.Imaging.ImageFormat) Then
            ' The inner CType takes the reflected ImageFormat, and the outer one converts it to
            ' the DevExpress format type that the option holds.
            RetVal.Options.Format = CType(CType(Property1.GetValue(Nothing), System.Drawing.Imaging.ImageFormat), DevExpress.Drawing.DXImageFormat)
        End If

        RetVal.Options.PageBorderColor = ReadExportColor(HTML(3))
        RetVal.Options.PageBorderWidth = CInt(HTML(4))
        RetVal.Options.PageRange = HTML(5)
        RetVal.Options.Resolution = CInt(HTML(6))
        RetVal.Options.RetainBackgroundTransparency = CBool(HTML(7))
        RetVal.Options.TextRenderingMode = CInt(HTML(8))

        Return RetVal

    End Function

    ''' <summary>
    ''' Fourteen fields are expected (0–13), but position 1 is not read, so CharacterSet comes from
    ''' position 2. This layout is not the same as ReadHTML's from position 3 onward.
    ''' </summary>
    Private Function ReadMHT(ByVal XLSXSettings As String) As ASMHT

        Dim RetVal As ASMHT = New ASMHT

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.CharacterSet = HTML(2)
        RetVal.Options.ExportMode = CInt(HTML(3))
        RetVal.Options.ExportWatermarks = CBool(HTML(4))
        RetVal.Options.InlineCss = CBool(HTML(5))
        RetVal.Options.PageBorderColor = ReadExportColor(HTML(6))
        RetVal.Options.PageBorderWidth = CInt(HTML(7))
        RetVal.Options.PageRange = HTML(8)

        RetVal.Options.RasterizationResolution = CInt(HTML(9))
        RetVal.Options.RemoveSecondarySymbols = CBool(HTML(10))
        RetVal.Options.TableLayout = CBool(HTML(11))
        RetVal.Options.Title = HTML(12)
        RetVal.Options.UseHRefHyperlinks = CBool(HTML(13))

        Return RetVal

    End Function


    ''' <summary>
    ''' Expects ten fields (0–9). AdditionalMetadata and NeverEmbeddedFonts are copied as raw text.
    ''' </summary>
    Private Function ReadPDF(ByVal XLSXSettings As String) As ASPDF

        Dim RetVal As ASPDF = New ASPDF

        Dim HTML = Split(XLSXSettings, "||")

        RetVal.Enabled = HTML(0)

        RetVal.Options.AdditionalMetadata = HTML(1)
        RetVal.Options.ConvertImagesToJpeg = CBool(HTML(2))
        RetVal.Options.ExportEditingFieldsToAcroForms = CBool(HTML(3))
        RetVal.Options.ImageQuality = CInt(HTML(4))
        RetVal.Options.NeverEmbeddedFonts = HTML(5)
        RetVal.Options.PageRange = HTML(6)
        RetVal.Options.PdfACompatibility = CInt(HTML(7))
        RetVal.Options.RasterizationResolution = CInt(HTML(8))
        RetVal.Options.ShowPrintDialogOnOpen = CBool(HTML(9))

        Return RetVal

    End Function

    ''' <summary>
    ''' The PDF document section has six fields, laid out differently from the spreadsheet one:
    ''' Keywords and Producer take the places of Category, Comments and Company.
    ''' </summary>
    Private Sub ReadPDFDocument(ByVal Options As ASPDF, ByVal XLSXDocument As String)

        Dim HTML = Split(XLSXDocument, "||")

        Options.Options.DocumentOptions.Application = HTML(0)
        Options.Options.DocumentOptions.Author = HTML(1)
        Options.Options.DocumentOptions.Keywords = HTML(2)
        Options.Options.DocumentOptions.Producer = HTML(3)
        Options.Options.DocumentOptions.Subject = HTML(4)
        Options.Options.DocumentOptions.Title = HTML(5)

    End Sub

    ''' <summary>
    ''' Position 0 is the encryption level code, 1 the open password and 2 the permissions password.
    ''' </summary>
    Private Sub ReadPDFEncryption(ByVal Options As ASPDF, ByVal XLSXEncryption As String)

        Dim HTML = Split(XLSXEncryption, "||")

        Options.Options.PasswordSecurityOptions.EncryptionLevel = CInt(HTML(0))
        Options.Options.PasswordSecurityOptions.OpenPassword = HTML(1)
        ' The permissions password is optional. A two-field string such as "2||x" has a Count of
        ' 2, so PermissionsPassword becomes an empty string instead of throwing.
        Options.Options.PasswordSecurityOptions.PermissionsPassword = If(HTML.Count() > 2, HTML(2), "")

        ' Called after both password fields are set, so DecryptPasswords sees the values read
        ' here.
        Options.DecryptPasswords()

    End Sub

    ''' <summary>
    ''' Expects four fields: flags at 0 and 2 converted with CBool, and permission level codes at 1
    ''' and 3 converted with CInt.
    ''' </summary>
    Private Sub ReadPDFPasswordSecurityPermissions(ByVal Options As ASPDF, ByVal XLSXEncryption As String)

        Dim HTML = Split(XLSXEncryption, "||")

        Options.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders = CBool(HTML(0))
        Options.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions = CInt(HTML(1))
        Options.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying = CBool(HTML(2))
        Options.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions = CInt(HTML(3))

    End Sub

End Class
