' Rebuilds a scheduler execution's saved settings from delimited text rows. Each row is dispatched
' by its field name to one of three places: a scalar property, a ViewParameter appended to
' ViewParameters, or one of six export-option groups (ExportOptions, ExportOptionsCSV,
' ExportOptionsPreview, ExportOptionsPrint, ExportOptionsEmail and ExportOptionsFile). Option
' Compare Text makes every Case match in Load ignore letter case. Per-format settings take two
' steps: an Allow row sets the format's options from a Read...Options helper, then modifier rows
' pass that current options object to a second helper. Text that spans lines travels in a single
' row through replacement tokens, which Load turns back into CRLF.
Option Compare Text

Imports PELLANIA.DataInterface.ConnectionProvider

Namespace PELLANIA
Partial Public Class SchedulerExecution

#Region "FileHeader"
    ''' <summary>
    ''' Applies saved field rows to this instance in file order. Each line is split on Delimiter.
    ''' Index 1 names a FileHeaderFields member and index 2 onward hold its value or values; index 0
    ''' is never read. Rows whose name matches no Case are skipped without error, and a repeated
    ''' single-value field keeps the last value read. Nothing is reset first, so fields absent from
    ''' the lines keep their current values.
    ''' </summary>
    Public Sub Load(ByVal Lines As List(Of String), V As Version)
        ' FileVersion always ends up as V. The PELLANIAVersion row sets it to V again and never
        ' reads its own value.
        FileVersion = V

        ' Each line is applied as soon as it is split, so the result depends on row order alone.
        ' An exception on any line leaves every earlier row applied and FileVersion already set. A
        ' Nothing list throws at the For Each, after FileVersion has been assigned.
        For Each l As String In Lines
            ' Split of an empty line gives one empty element, so an empty line or one with no
            ' Delimiter has no index 1. It raises IndexOutOfRangeException and ends the load
            ' part-way. A value that itself contains Delimiter is cut at that point for the
            ' single-value fields, which only read index 2.
            Dim RowData() As String = Split(l, Delimiter)
            ' Under Option Compare Text the names are matched case-insensitively. They come from
            ' the enum's ToString, so renaming a FileHeaderFields member makes rows saved under
            ' the old name fall through unmatched.
            Select Case RowData(1)
                ' Select Case tests the Cases from top to bottom and runs only the first match,
                ' and each Case name is built by ToString when it is tested. If two members ever
                ' produced the same text, the lower Case would never run.
                Case FileHeaderFields.EncryptData.ToString
                    ' EncryptData is stored like any other row, and Load never consults it, so it
                    ' does not change how later rows are read here.
                    EncryptData = RowData(2)
                ' This row needs only index 1, so a PELLANIAVersion line with no value part loads
                ' without error. Every other Case reads index 2 and would throw on such a line.
                Case FileHeaderFields.PELLANIAVersion.ToString
                    FileVersion = V
                ' Name rows are stored as read. Nothing in Load requires them to appear or to be
                ' non-empty, so an absent row leaves the previous name in place.
                Case FileHeaderFields.SchedulerExecutionName.ToString
                    SchedulerExecutionName = RowData(2)
                Case FileHeaderFields.ProjectName.ToString
                    ProjectName = RowData(2)
                Case FileHeaderFields.Enabled.ToString
                    ' This is the execution's own Enabled flag. ViewParameter.Enabled and the
                    ' Enabled of each export-option group further down are different properties
                    ' set by other rows.
                    Enabled = RowData(2)
                Case FileHeaderFields.RunAs.ToString
                    RunAs = RowData(2)
                Case FileHeaderFields.RunAsHost.ToString
                    RunAsHost = RowData(2)
                Case FileHeaderFields.BypassPromptsOnInteractive.ToString
                    BypassPromptsOnInteractive = RowData(2)
                Case FileHeaderFields.RunHidden.ToString
                    RunHidden = RowData(2)
                Case FileHeaderFields.RunWithHighestPrivileges.ToString
                    RunWithHighestPrivileges = RowData(2)
                ' The username, save-password flag and password are three independent rows. Load
                ' does not require RunAsSavePassword to be true before it stores RunAsPassword.
                Case FileHeaderFields.RunAsUsername.ToString
                    RunAsUsername = RowData(2)
                Case FileHeaderFields.RunAsSavePassword.ToString
                    RunAsSavePassword = RowData(2)
                Case FileHeaderFields.RunAsPassword.ToString
                    RunAsPassword = RowData(2)
                ' CommandLineOverride is stored without <NEWLINE> decoding. Only Notes and the two
                ' notify messages turn that token back into line breaks.
                Case FileHeaderFields.CommandLineOverrideEnabled.ToString
                    CommandLineOverrideEnabled = RowData(2)
                Case FileHeaderFields.CommandLineOverride.ToString
                    CommandLineOverride = RowData(2)
                ' Enable flags and the values they govern arrive in separate rows and are stored
                ' independently, so DestinationDBName is kept even when DestinationDBEnabled is
                ' false.
                Case FileHeaderFields.DestinationDBEnabled.ToString
                    DestinationDBEnabled = RowData(2)
                Case FileHeaderFields.DestinationDBName.ToString
                    DestinationDBName = RowData(2)
                Case FileHeaderFields.ReportObjectName.ToString
                    ReportObjectName = RowData(2)
                Case FileHeaderFields.ReportObjectType.ToString
                    ReportObjectType = RowData(2)
                Case FileHeaderFields.Notes.ToString
                    ' Line breaks are stored as the <NEWLINE> token because one field occupies one
                    ' line; the two notify messages use the same token. Example: "a<NEWLINE>b"
                    ' loads as "a", CRLF, "b".
                    Notes = RowData(2).Replace("<NEWLINE>", vbCrLf)
                ' The notify flags take index 2 unchanged, and only the message rows below decode
                ' the token.
                Case FileHeaderFields.NotifyOnSuccess.ToString
                    NotifyOnSuccess = RowData(2)
                Case FileHeaderFields.NotifyOnFailure.ToString
                    NotifyOnFailure = RowData(2)
                Case FileHeaderFields.NotifySuccessMessage.ToString
                    NotifySuccessMessage = RowData(2).Replace("<NEWLINE>", vbCrLf)
                Case FileHeaderFields.NotifyFailureMessage.ToString
                    NotifyFailureMessage = RowData(2).Replace("<NEWLINE>", vbCrLf)
                ' LogEnabled and LogLocation are separate rows. The location is stored as text
                ' whatever the flag says, and Load does no path check on it.
                Case FileHeaderFields.LogEnabled.ToString
                    LogEnabled = RowData(2)
                Case FileHeaderFields.LogLocation.ToString
                    LogLocation = RowData(2)
                ' ScheduleInterval, ScheduleType and ScheduleEnabled are three separate rows. Load
                ' does not check that an interval suits the type, or that any of the three is
                ' present.
                Case FileHeaderFields.ScheduleInterval.ToString
                    ScheduleInterval = RowData(2)
                Case FileHeaderFields.ScheduleType.ToString
                    ScheduleType = RowData(2)
                Case FileHeaderFields.ScheduleEnabled.ToString
                    ScheduleEnabled = RowData(2)
                Case FileHeaderFields.StartDateEnabled.ToString
                    StartDateEnabled = RowData(2)
                Case FileHeaderFields.EndDateEnabled.ToString
                    EndDateEnabled = RowData(2)
                ' If the date and time properties are not strings, the text is converted in the
                ' assignment itself, and text that cannot convert throws there and ends the load.
                ' Each enable flag is kept apart from its date or time, as with the other flag
                ' pairs.
                Case FileHeaderFields.StartDate.ToString
                    StartDate = RowData(2)
                Case FileHeaderFields.EndDate.ToString
                    EndDate = RowData(2)
                Case FileHeaderFields.StartTimeEnabled.ToString
                    StartTimeEnabled = RowData(2)
                Case FileHeaderFields.EndTimeEnabled.ToString
                    EndTimeEnabled = RowData(2)
                Case FileHeaderFields.StartTime.ToString
                    StartTime = RowData(2)
                Case FileHeaderFields.EndTime.ToString
                    EndTime = RowData(2)
                Case FileHeaderFields.ViewParam.ToString
                    ' ViewParam rows are positional. Indices 2 to 12 are read unconditionally, so
                    ' a row needs at least 13 parts or it throws before the parameter is added.
                    ' Later columns are read behind count checks.
                    Dim NewViewParam As New ViewParameter
                    ' The first four fields come from fixed indices 2 to 5. The reads then jump to
                    ' the query-override columns before returning to index 6, so the statement
                    ' order here does not follow column order.
                    NewViewParam.Name = RowData(2)
                    NewViewParam.Type = RowData(3)
                    NewViewParam.Dynamic = RowData(4)
                    NewViewParam.DefaultValue = RowData(5)
                    ' The query-override columns 31 to 35 are each checked on their own, so a row
                    ' ending anywhere in that range still loads. Missing flags default to False
                    ' and missing texts to "". Columns 26 to 30 are not read here.
                    NewViewParam.QueryOverride_Enabled = If(RowData.Count > 31, RowData(31), False)
                    NewViewParam.QueryOverride_Dynamic = If(RowData.Count > 32, RowData(32), False)
                    ' Multi-line text inside a ViewParam row uses the ">!<" token rather than
                    ' <NEWLINE>, so the writer must encode these columns with ">!<".
                    NewViewParam.QueryOverride_Value = If(RowData.Count > 33, RowData(33).Replace(">!<", vbCrLf), "")
                    NewViewParam.QueryOverride_ParameterOverride = If(RowData.Count > 34, RowData(34).Replace(">!<", vbCrLf), "")
                    NewViewParam.QueryOverride_ParameterOverrideValue = If(RowData.Count > 35, RowData(35).Replace(">!<", vbCrLf), "")
                    ' RowData(6) holds the value list. Entries are separated by ">|<", and each
                    ' entry's value and description by ">,<". Example: "1>,<Yes>|<0>,<No>|<X"
                    ' gives (1, Yes), (0, No) and (X, ""). An empty column still yields one entry
                    ' with empty value and description, because Split returns a single empty
                    ' string.
                    Dim ParamList As String() = Split(RowData(6), ">|<")
                    ' Every entry of the value list becomes one ParameterValue, in column order.
                    ' That includes an empty entry between two adjacent ">|<" tokens, which gives
                    ' a ParameterValue with empty value and description.
                    For i As Integer = 0 To ParamList.Count - 1
                        Dim Val() As String = Split(ParamList(i), ">,<")
                        ' Parts after the second in one entry are dropped, so a description cannot
                        ' contain ">,<".
                        If Val.Count > 1 Then
                            NewViewParam.ValueList.Add(New ParameterValue With {.Value = Val(0), .Description = Val(1)})
                        Else
                            ' The entry had no ">,<", so the whole entry, which equals Val(0),
                            ' becomes the value.
                            NewViewParam.ValueList.Add(New ParameterValue With {.Value = ParamList(i), .Description = ""})
                        End If
                    Next
                    ' DynamicQuery is the only column before index 31 that decodes the ">!<"
                    ' token. DataType through Order at indices 8 to 12 are taken unchanged.
                    NewViewParam.DynamicQuery = RowData(7).Replace(">!<", vbCrLf)
                    NewViewParam.DataType = RowData(8)
                    NewViewParam.ObjectIdentifier = RowData(9)
                    NewViewParam.Description = RowData(10)
                    ' Order is stored as read. Load appends parameters in file order and never
                    ' sorts ViewParameters by this value.
                    NewViewParam.PromptPage = RowData(11)
                    NewViewParam.Order = RowData(12)
                    ' Each optional read tests a count at least one above the index it reads, so
                    ' none of them can go out of range. Example: a 15-part row sets Enabled from
                    ' index 13 and VariableFilter from index 14, and every later property keeps
                    ' the value a new ViewParameter starts with.
                    If RowData.Count >= 14 Then NewViewParam.Enabled = RowData(13)
                    If RowData.Count >= 15 Then NewViewParam.VariableFilter = RowData(14)
                    If RowData.Count >= 17 Then NewViewParam.AllowSuppressSQL = RowData(15)
                    If RowData.Count >= 17 Then NewViewParam.SQLStatement = RowData(16)
                    If RowData.Count >= 18 Then NewViewParam.SuppressValue = RowData(17)
                    If RowData.Count >= 19 Then NewViewParam.Required = RowData(18)
                    If RowData.Count >= 20 Then NewViewParam.EnabledByParameter = RowData(19)
                    If RowData.Count >= 21 Then NewViewParam.ParameterValue = RowData(20)
                    ' DialogType needs at least 22 parts and Value at least 23. Because of the
                    ' nested If, a row of 21 parts or fewer reads nothing past index 20.
                    If RowData.Count > 21 Then
                        NewViewParam.DialogType = RowData(21)
                        If RowData.Count > 22 Then NewViewParam.Value = RowData(22)
                        ' The three date/time picker columns 23 to 25 are read only when all of
                        ' them are present, that is, at least 26 parts.
                        If RowData.Count >= 26 Then NewViewParam.DateTimePickerType = RowData(23)
                        If RowData.Count >= 26 Then NewViewParam.DateFormat = RowData(24)
                        If RowData.Count >= 26 Then NewViewParam.TimeFormat = RowData(25)
                    End If
                    ' ViewParameters is appended to and never cleared here. Each ViewParam row
                    ' adds one parameter, and loading into a filled instance keeps the earlier
                    ' ones.
                    ViewParameters.Add(NewViewParam)
                ' ExportOptions is filled only by the rows from here through DataExportOrder. None
                ' of the per-format rows below write to it.
                Case FileHeaderFields.DataExportAllowed.ToString
                    ExportOptions.Enabled = RowData(2)
                Case FileHeaderFields.DataExportAllowShowGridLines.ToString
                    ExportOptions.ShowGridLines = RowData(2)
                Case FileHeaderFields.DataExportFileName.ToString
                    ExportOptions.FileName = RowData(2)
                Case FileHeaderFields.DataExportLocation.ToString
                    ExportOptions.ExportLocation = RowData(2)
                Case FileHeaderFields.DataExportAddDateAfter.ToString
                    ExportOptions.AddDateAfter = RowData(2)
                Case FileHeaderFields.DataExportAddDateBefore.ToString
                    ExportOptions.AddDateBefore = RowData(2)
                Case FileHeaderFields.DataExportDateFormat.ToString
                    ExportOptions.DateFormat = RowData(2)
                ' Details, Summary, Pivot and Chart are four separate flag rows, each stored on
                ' ExportOptions without reference to the others.
                Case FileHeaderFields.DataExportAllowDetails.ToString
                    ExportOptions.Details = RowData(2)
                Case FileHeaderFields.DataExportAllowSummary.ToString
                    ExportOptions.Summary = RowData(2)
                Case FileHeaderFields.DataExportAllowPivot.ToString
                    ExportOptions.Pivot = RowData(2)
                Case FileHeaderFields.DataExportAllowChart.ToString
                    ExportOptions.Chart = RowData(2)
                Case FileHeaderFields.DataExportOrder.ToString
                    ' The value is four names separated by ">,<". Only a list of exactly four
                    ' replaces Order with a new list. Any other count, including an empty value,
                    ' leaves the existing Order unchanged.
                    Dim OrderParams() As String = Split(RowData(2), ">,<")
                    If OrderParams.Count = 4 Then
                        ' A new list replaces Order instead of the old one being cleared, so any
                        ' code still holding the previous list keeps its old contents.
                        ExportOptions.Order = New List(Of String)
                        ' The four names are copied in file order, with no check for duplicates or
                        ' unknown names.
                        For i As Integer = 0 To OrderParams.Count - 1
                            ExportOptions.Order.Add(OrderParams(i))
                        Next
                    End If
                Case FileHeaderFields.DataExportCSVSettings.ToString
                    ' This group receives every data-export format row below, plus Printer and
                    ' EnablePrint.
                    ExportOptionsCSV.Enabled = RowData(2)
                Case FileHeaderFields.DataExportCSVFileName.ToString
                    ExportOptionsCSV.FileName = RowData(2)
                Case FileHeaderFields.DataExportCSVLocation.ToString
                    ExportOptionsCSV.ExportLocation = RowData(2)
                Case FileHeaderFields.DataExportCSVAddDateAfter.ToString
                    ExportOptionsCSV.AddDateAfter = RowData(2)
                Case FileHeaderFields.DataExportCSVAddDateBefore.ToString
                    ExportOptionsCSV.AddDateBefore = RowData(2)
                ' The fixed-date field names follow no single pattern (FixedDateCSV,
                ' DateFixedPreview, PrintFixedDate, FixedDateEmail, FixedDateFile), yet all set
                ' DateValue. The writer must use these exact names.
                Case FileHeaderFields.FixedDateCSV.ToString
                    ExportOptionsCSV.DateValue = RowData(2)
                Case FileHeaderFields.DataExportCSVDateFormat.ToString
                    ExportOptionsCSV.DateFormat = RowData(2)
                ' Each Read...Options helper takes the whole column text as its only argument, and
                ' its result is assigned to the format. The same helper serves every group that
                ' has that format, so all five per-format sections share one encoding for it.
                Case FileHeaderFields.DataExportCSVAllow.ToString
                    ExportOptionsCSV.CSV = ReadCSVOptions(RowData(2))
                Case FileHeaderFields.DataExportDOCXAllow.ToString
                    ' Each "Allow" row assigns the options object for one format outright. The
                    ' WithoutContextualView, WithoutFormat, watermark, restriction and signature
                    ' rows instead hand the current object to a helper. Because rows apply in file
                    ' order, a helper row placed before its Allow row acts on a value that the
                    ' Allow row then replaces. This holds in every section below.
                    ExportOptionsCSV.DOCX = ReadDOCXOptions(RowData(2))
                Case FileHeaderFields.DataExportDOCXAllowWithoutContextualView.ToString
                    ' The modifier helper is given the group's current DOCX value, which is
                    ' whatever the latest DataExportDOCXAllow row produced, or the value held
                    ' before Load if no such row has come yet.
                    ReadDOCXWithoutContextualView(ExportOptionsCSV.DOCX, RowData(2))
                Case FileHeaderFields.DataExportHtmlAllow.ToString
                    ExportOptionsCSV.HTML = ReadHTMLOptions(RowData(2))
                Case FileHeaderFields.DataExportImageAllow.ToString
                    ExportOptionsCSV.Image = ReadImageOptions(RowData(2))
                Case FileHeaderFields.DataExportMHTAllow.ToString
                    ExportOptionsCSV.MHT = ReadMHTOptions(RowData(2))
                Case FileHeaderFields.DataExportPDFAllow.ToString
                    ExportOptionsCSV.PDF = ReadPDFOptions(RowData(2))
                Case FileHeaderFields.DataExportPDFAllowWaterMarks.ToString
                    ReadPDFWatermark(ExportOptionsCSV.PDF, RowData(2))
                ' In this group the restriction row is named DataExportPDFAllowNoOptions, yet it
                ' calls ReadPDFRestriction just like the PDFRestriction rows of the other groups.
                Case FileHeaderFields.DataExportPDFAllowNoOptions.ToString
                    ReadPDFRestriction(ExportOptionsCSV.PDF, RowData(2))
                Case FileHeaderFields.DataExportPDFAllowSignature.ToString
                    ReadPDFSignature(ExportOptionsCSV.PDF, RowData(2))
                Case FileHeaderFields.DataExportRTFAllow.ToString
                    ExportOptionsCSV.RTF = ReadRTFOptions(RowData(2))
                Case FileHeaderFields.DataExportTextAllow.ToString
                    ExportOptionsCSV.Text = ReadTextOptions(RowData(2))
                ' XLS and XLSX each take two modifier rows, WithoutContextualView and
                ' WithoutFormat. DOCX takes only WithoutContextualView and PDF takes watermark,
                ' restriction and signature. CSV, HTML, Image, MHT, RTF and Text take none, and
                ' this split is the same in all five groups.
                Case FileHeaderFields.DataExportXLSAllow.ToString
                    ExportOptionsCSV.XLS = ReadXLSOptions(RowData(2))
                Case FileHeaderFields.DataExportXLSAllowWithoutContextualView.ToString
                    ReadXLSWithoutContextualView(ExportOptionsCSV.XLS, RowData(2))
                Case FileHeaderFields.DataExportXLSAllowWithoutFormat.ToString
                    ReadXLSWithoutFormat(ExportOptionsCSV.XLS, RowData(2))
                Case FileHeaderFields.DataExportXLSXAllow.ToString
                    ExportOptionsCSV.XLSX = ReadXLSXOptions(RowData(2))
                Case FileHeaderFields.DataExportXLSXAllowWithoutContextualView.ToString
                    ReadXLSXWithoutContextualView(ExportOptionsCSV.XLSX, RowData(2))
                Case FileHeaderFields.DataExportXLSXAllowWithoutFormat.ToString
                    ReadXLSXWithoutFormat(ExportOptionsCSV.XLSX, RowData(2))
                ' Printer and EnablePrint exist only in this group. The Print section below has no
                ' row for either.
                Case FileHeaderFields.DataExportPrinter.ToString
                    ExportOptionsCSV.Printer = RowData(2)
                Case FileHeaderFields.DataExportEnablePrint.ToString
                    ExportOptionsCSV.EnablePrint = RowData(2)
                ' The names cross over here: the UsePreviewExport field sets Enabled, and
                ' DataExportUsePreviewExport sets UsePreviewExport. Keep this mapping when writing
                ' the file.
                Case FileHeaderFields.UsePreviewExport.ToString
                    ExportOptionsPreview.Enabled = RowData(2)
                Case FileHeaderFields.DataExportUsePreviewExport.ToString
                    ExportOptionsPreview.UsePreviewExport = RowData(2)
                ' Apart from the Enabled crossover above, the Preview rows map onto the same
                ' properties as the Print, Email and File groups, under the Preview and
                ' PreviewAllow prefixes.
                Case FileHeaderFields.PreviewFileName.ToString
                    ExportOptionsPreview.FileName = RowData(2)
                Case FileHeaderFields.PreviewExportLocation.ToString
                    ExportOptionsPreview.ExportLocation = RowData(2)
                Case FileHeaderFields.PreviewAddDateAfter.ToString
                    ExportOptionsPreview.AddDateAfter = RowData(2)
                Case FileHeaderFields.PreviewAddDateBefore.ToString
                    ExportOptionsPreview.AddDateBefore = RowData(2)
                Case FileHeaderFields.DateFixedPreview.ToString
                    ExportOptionsPreview.DateValue = RowData(2)
                Case FileHeaderFields.PreviewAddDateDateFormat.ToString
                    ExportOptionsPreview.DateFormat = RowData(2)
                ' From here each Preview format row calls the same helper as the matching
                ' CSV-group row, but on ExportOptionsPreview.
                Case FileHeaderFields.PreviewAllowCSV.ToString
                    ExportOptionsPreview.CSV = ReadCSVOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowDOCX.ToString
                    ExportOptionsPreview.DOCX = ReadDOCXOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowDOCXWithoutContextualView.ToString
                    ReadDOCXWithoutContextualView(ExportOptionsPreview.DOCX, RowData(2))
                Case FileHeaderFields.PreviewAllowHTML.ToString
                    ExportOptionsPreview.HTML = ReadHTMLOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowImage.ToString
                    ExportOptionsPreview.Image = ReadImageOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowMHT.ToString
                    ExportOptionsPreview.MHT = ReadMHTOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowPDF.ToString
                    ExportOptionsPreview.PDF = ReadPDFOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowPDFWatermark.ToString
                    ReadPDFWatermark(ExportOptionsPreview.PDF, RowData(2))
                Case FileHeaderFields.PreviewAllowPDFRestriction.ToString
                    ReadPDFRestriction(ExportOptionsPreview.PDF, RowData(2))
                Case FileHeaderFields.PreviewAllowPDFSignature.ToString
                    ReadPDFSignature(ExportOptionsPreview.PDF, RowData(2))
                Case FileHeaderFields.PreviewAllowRTF.ToString
                    ExportOptionsPreview.RTF = ReadRTFOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowText.ToString
                    ExportOptionsPreview.Text = ReadTextOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowXLS.ToString
                    ExportOptionsPreview.XLS = ReadXLSOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowXLSWithoutContextualView.ToString
                    ReadXLSWithoutContextualView(ExportOptionsPreview.XLS, RowData(2))
                Case FileHeaderFields.PreviewAllowXLSWithoutFormat.ToString
                    ReadXLSWithoutFormat(ExportOptionsPreview.XLS, RowData(2))
                Case FileHeaderFields.PreviewAllowXLSX.ToString
                    ExportOptionsPreview.XLSX = ReadXLSXOptions(RowData(2))
                Case FileHeaderFields.PreviewAllowXLSXWithoutContextualView.ToString
                    ReadXLSXWithoutContextualView(ExportOptionsPreview.XLSX, RowData(2))
                Case FileHeaderFields.PreviewAllowXLSXWithoutFormat.ToString
                    ReadXLSXWithoutFormat(ExportOptionsPreview.XLSX, RowData(2))
                ' The Print, Email and Preview sections share one layout: Enabled,
                ' UsePreviewExport, file name, location, date after and before, fixed date and
                ' date format, then the per-format rows.
                Case FileHeaderFields.PrintOptionsAllowed.ToString
                    ExportOptionsPrint.Enabled = RowData(2)
                ' PrintOptionsUsePreview sets UsePreviewExport directly, without the crossover of
                ' the Preview rows, and PrintOptionsAllowed above sets Enabled.
                Case FileHeaderFields.PrintOptionsUsePreview.ToString
                    ExportOptionsPrint.UsePreviewExport = RowData(2)
                Case FileHeaderFields.PrintOptionsFileName.ToString
                    ExportOptionsPrint.FileName = RowData(2)
                Case FileHeaderFields.PrintOptionsLocation.ToString
                    ExportOptionsPrint.ExportLocation = RowData(2)
                Case FileHeaderFields.PrintOptionsAddDateAfter.ToString
                    ExportOptionsPrint.AddDateAfter = RowData(2)
                Case FileHeaderFields.PrintOptionsAddDateBefore.ToString
                    ExportOptionsPrint.AddDateBefore = RowData(2)
                Case FileHeaderFields.PrintFixedDate.ToString
                    ExportOptionsPrint.DateValue = RowData(2)
                Case FileHeaderFields.PrintOptionsDateFormat.ToString
                    ExportOptionsPrint.DateFormat = RowData(2)
                Case FileHeaderFields.PrintAllowCSV.ToString
                    ExportOptionsPrint.CSV = ReadCSVOptions(RowData(2))
                Case FileHeaderFields.PrintAllowDOCX.ToString
                    ExportOptionsPrint.DOCX = ReadDOCXOptions(RowData(2))
                Case FileHeaderFields.PrintAllowDOCXWithoutContextualView.ToString
                    ReadDOCXWithoutContextualView(ExportOptionsPrint.DOCX, RowData(2))
                Case FileHeaderFields.PrintAllowHTML.ToString
                    ExportOptionsPrint.HTML = ReadHTMLOptions(RowData(2))
                Case FileHeaderFields.PrintAllowImage.ToString
                    ExportOptionsPrint.Image = ReadImageOptions(RowData(2))
                Case FileHeaderFields.PrintAllowMHT.ToString
                    ExportOptionsPrint.MHT = ReadMHTOptions(RowData(2))
                Case FileHeaderFields.PrintAllowPDF.ToString
                    ExportOptionsPrint.PDF = ReadPDFOptions(RowData(2))
                ' The Print PDF modifiers receive ExportOptionsPrint.PDF: the object from the
                ' latest PrintAllowPDF row, or the existing value if no such row came earlier.
                Case FileHeaderFields.PrintAllowPDFWatermark.ToString
                    ReadPDFWatermark(ExportOptionsPrint.PDF, RowData(2))
                Case FileHeaderFields.PrintAllowPDFRestriction.ToString
                    ReadPDFRestriction(ExportOptionsPrint.PDF, RowData(2))
                Case FileHeaderFields.PrintAllowPDFSignature.ToString
                    ReadPDFSignature(ExportOptionsPrint.PDF, RowData(2))
                Case FileHeaderFields.PrintAllowRTF.ToString
                    ExportOptionsPrint.RTF = ReadRTFOptions(RowData(2))
                Case FileHeaderFields.PrintAllowText.ToString
                    ExportOptionsPrint.Text = ReadTextOptions(RowData(2))
                Case FileHeaderFields.PrintAllowXLS.ToString
                    ExportOptionsPrint.XLS = ReadXLSOptions(RowData(2))
                Case FileHeaderFields.PrintAllowXLSWithoutContextualView.ToString
                    ReadXLSWithoutContextualView(ExportOptionsPrint.XLS, RowData(2))
                Case FileHeaderFields.PrintAllowXLSWithoutFormat.ToString
                    ReadXLSWithoutFormat(ExportOptionsPrint.XLS, RowData(2))
                Case FileHeaderFields.PrintAllowXLSX.ToString
                    ExportOptionsPrint.XLSX = ReadXLSXOptions(RowData(2))
                Case FileHeaderFields.PrintAllowXLSXWithoutContextualView.ToString
                    ReadXLSXWithoutContextualView(ExportOptionsPrint.XLSX, RowData(2))
                Case FileHeaderFields.PrintAllowXLSXWithoutFormat.ToString
                    ReadXLSXWithoutFormat(ExportOptionsPrint.XLSX, RowData(2))
                ' Email rows carry the EmailSettings prefix except FixedDateEmail, which still
                ' sets DateValue. Otherwise the layout matches the Print section row for row.
                Case FileHeaderFields.EmailSettingsAllowed.ToString
                    ExportOptionsEmail.Enabled = RowData(2)
                Case FileHeaderFields.EmailSettingsUsePreview.ToString
                    ExportOptionsEmail.UsePreviewExport = RowData(2)
                Case FileHeaderFields.EmailSettingsFileName.ToString
                    ExportOptionsEmail.FileName = RowData(2)
                Case FileHeaderFields.EmailSettingsLocation.ToString
                    ExportOptionsEmail.ExportLocation = RowData(2)
                Case FileHeaderFields.EmailSettingsAddDateAfter.ToString
                    ExportOptionsEmail.AddDateAfter = RowData(2)
                Case FileHeaderFields.EmailSettingsAddDateBefore.ToString
                    ExportOptionsEmail.AddDateBefore = RowData(2)
                Case FileHeaderFields.FixedDateEmail.ToString
                    ExportOptionsEmail.DateValue = RowData(2)
                Case FileHeaderFields.EmailSettingsDateFormat.ToString
                    ExportOptionsEmail.DateFormat = RowData(2)
                Case FileHeaderFields.EmailSettingsAllowCSV.ToString
                    ExportOptionsEmail.CSV = ReadCSVOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowDOCX.ToString
                    ExportOptionsEmail.DOCX = ReadDOCXOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowDOCXWithoutContextualView.ToString
                    ReadDOCXWithoutContextualView(ExportOptionsEmail.DOCX, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowHTML.ToString
                    ExportOptionsEmail.HTML = ReadHTMLOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowImage.ToString
                    ExportOptionsEmail.Image = ReadImageOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowMHT.ToString
                    ExportOptionsEmail.MHT = ReadMHTOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowPDF.ToString
                    ExportOptionsEmail.PDF = ReadPDFOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowPDFWatermark.ToString
                    ReadPDFWatermark(ExportOptionsEmail.PDF, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowPDFRestriction.ToString
                    ReadPDFRestriction(ExportOptionsEmail.PDF, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowPDFSignature.ToString
                    ReadPDFSignature(ExportOptionsEmail.PDF, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowRTF.ToString
                    ExportOptionsEmail.RTF = ReadRTFOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowText.ToString
                    ExportOptionsEmail.Text = ReadTextOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLS.ToString
                    ExportOptionsEmail.XLS = ReadXLSOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLSWithoutContextualView.ToString
                    ReadXLSWithoutContextualView(ExportOptionsEmail.XLS, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLSWithoutFormat.ToString
                    ReadXLSWithoutFormat(ExportOptionsEmail.XLS, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLSX.ToString
                    ExportOptionsEmail.XLSX = ReadXLSXOptions(RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLSXWithoutContextualView.ToString
                    ReadXLSXWithoutContextualView(ExportOptionsEmail.XLSX, RowData(2))
                Case FileHeaderFields.EmailSettingsAllowXLSXWithoutFormat.ToString
                    ReadXLSXWithoutFormat(ExportOptionsEmail.XLSX, RowData(2))
                ' Unlike Print, Email and Preview, this section has no UsePreviewExport row.
                Case FileHeaderFields.FileSettingsAllowed.ToString
                    ' FileSettingsAllowed sets Enabled directly, as the Print and Email sections
                    ' do.
                    ExportOptionsFile.Enabled = RowData(2)
                Case FileHeaderFields.FileSettingsFileName.ToString
                    ExportOptionsFile.FileName = RowData(2)
                Case FileHeaderFields.FileSettingsLocation.ToString
                    ExportOptionsFile.ExportLocation = RowData(2)
                Case FileHeaderFields.FileSettingsAddDateAfter.ToString
                    ExportOptionsFile.AddDateAfter = RowData(2)
                Case FileHeaderFields.FileSettingsAddDateBefore.ToString
                    ExportOptionsFile.AddDateBefore = RowData(2)
                Case FileHeaderFields.FixedDateFile.ToString
                    ExportOptionsFile.DateValue = RowData(2)
                Case FileHeaderFields.FileSettingsDateFormat.ToString
                    ExportOptionsFile.DateFormat = RowData(2)
                Case FileHeaderFields.FileSettingsAllowCSV.ToString
                    ExportOptionsFile.CSV = ReadCSVOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowDOCX.ToString
                    ExportOptionsFile.DOCX = ReadDOCXOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowDOCXWithoutContextualView.ToString
                    ReadDOCXWithoutContextualView(ExportOptionsFile.DOCX, RowData(2))
                Case FileHeaderFields.FileSettingsAllowHTML.ToString
                    ExportOptionsFile.HTML = ReadHTMLOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowImage.ToString
                    ExportOptionsFile.Image = ReadImageOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowMHT.ToString
                    ExportOptionsFile.MHT = ReadMHTOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowPDF.ToString
                    ExportOptionsFile.PDF = ReadPDFOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowPDFWatermark.ToString
                    ReadPDFWatermark(ExportOptionsFile.PDF, RowData(2))
                Case FileHeaderFields.FileSettingsAllowPDFRestriction.ToString
                    ReadPDFRestriction(ExportOptionsFile.PDF, RowData(2))
                Case FileHeaderFields.FileSettingsAllowPDFSignature.ToString
                    ReadPDFSignature(ExportOptionsFile.PDF, RowData(2))
                Case FileHeaderFields.FileSettingsAllowRTF.ToString
                    ExportOptionsFile.RTF = ReadRTFOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowText.ToString
                    ExportOptionsFile.Text = ReadTextOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowXLS.ToString
                    ExportOptionsFile.XLS = ReadXLSOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowXLSWithoutContextualView.ToString
                    ReadXLSWithoutContextualView(ExportOptionsFile.XLS, RowData(2))
                Case FileHeaderFields.FileSettingsAllowXLSWithoutFormat.ToString
                    ReadXLSWithoutFormat(ExportOptionsFile.XLS, RowData(2))
                ' The File group ends with the same XLSX trio as every other group: an Allow row
                ' that assigns the options, then the WithoutContextualView and WithoutFormat rows
                ' that act on them.
                Case FileHeaderFields.FileSettingsAllowXLSX.ToString
                    ExportOptionsFile.XLSX = ReadXLSXOptions(RowData(2))
                Case FileHeaderFields.FileSettingsAllowXLSXWithoutContextualView.ToString
                    ReadXLSXWithoutContextualView(ExportOptionsFile.XLSX, RowData(2))
                Case FileHeaderFields.FileSettingsAllowXLSXWithoutFormat.ToString
                    ReadXLSXWithoutFormat(ExportOptionsFile.XLSX, RowData(2))

            End Select
        Next

    End Sub

#End Region

End Class
End Namespace
