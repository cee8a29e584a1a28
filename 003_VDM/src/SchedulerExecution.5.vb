Imports System.IO

Partial Public Class SchedulerExecution

#Region "Save"

    ''' <summary>
    ''' Appends one scheduled job to FileName as a block of "!!Key!!value" lines. Format lines join
    ''' several option values with "||". Nothing here removes an existing block, so saving the same
    ''' job twice leaves two blocks. Replace is called on m_MailBody, m_CommandText,
    ''' m_PowerShellText and the multi-line parameter texts, so none of them may be Nothing when
    ''' Save runs.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        ' The second argument True opens the file for appending and creates it if it does not
        ' exist. Earlier content is kept, so several job blocks can share one file. The writer
        ' uses the default UTF-8 encoding.
        Dim SW As New StreamWriter(FileName, True)

        ' The start marker and the end marker at the bottom mark off this job from any other
        ' blocks appended to the same file. A reader can use them to find where each job begins
        ' and ends.
        SW.Write("!!StartSchedulerExecution!!" & vbCrLf)

        ' Visual Basic's & turns Boolean members into "True" or "False". Enum-typed values joined
        ' with & become their underlying number, not the member name. Renumbering such an enum
        ' changes the meaning of a saved line.
        SW.Write("!!Enabled!!" & _Enabled & vbCrLf)
        SW.Write("!!View!!" & m_View & vbCrLf)
        SW.Write("!!JobName!!" & m_JobName & vbCrLf)
        SW.Write("!!NoDataNoExport!!" & m_NoDataNoExport & vbCrLf)
        SW.Write("!!SeparateSession!!" & _SeparateSession & vbCrLf)

        SW.Write("!!EmailAttachments!!" & m_EmailAttachments & vbCrLf)
        SW.Write("!!AIAnalysis!!" & m_AIAnalysis & vbCrLf)
        SW.Write("!!IncludeInJobEmail!!" & m_IncludeInJobEmail & vbCrLf)
        SW.Write("!!EmbedFR!!" & m_EmbedFR & vbCrLf)
        SW.Write("!!EmailAttachmentsProfile!!" & m_EmailAttachmentsProfile & vbCrLf)

        ' Success and failure notices each pair an on/off flag with a profile name, always in the
        ' order success first, then failure.
        SW.Write("!!EmailOnSuccess!!" & m_EmailOnSuccess & vbCrLf)
        SW.Write("!!SuccessEmailProfile!!" & m_SuccessEmailProfile & vbCrLf)
        SW.Write("!!EmailOnFailure!!" & m_EmailOnFailure & vbCrLf)
        SW.Write("!!FailureEmailProfile!!" & m_FailureEmailProfile & vbCrLf)

        SW.Write("!!AttachFile!!" & m_AttachFile & vbCrLf)
        ' Key names do not have to match member names: m_EmailTo is stored under "MailTo" and
        ' m_EmailCC under "MailCC". The key text identifies the line in the file, so renaming a
        ' member does not change the file, but changing a key string does.
        SW.Write("!!MailTo!!" & m_EmailTo & vbCrLf)
        SW.Write("!!MailCC!!" & m_EmailCC & vbCrLf)
        SW.Write("!!MailSubject!!" & m_MailSubject & vbCrLf)
        ' Records end with vbCrLf, so a CRLF inside the mail body would end the record early. Each
        ' CRLF pair is written as "<br///>" instead. Only the two-character pair is replaced; a
        ' lone CR or LF goes through unchanged.
        SW.Write("!!MailBody!!" & m_MailBody.Replace(vbCrLf, "<br///>") & vbCrLf)

        SW.Write("!!EnableCommandPostProcess!!" & m_EnableCommandPostProcess & vbCrLf)
        SW.Write("!!EnablePowerShellPostProcess!!" & m_EnablePowerShellPostProcess & vbCrLf)
        ' Command and PowerShell text use the same "<br///>" token as the mail body, so all three
        ' are restored with the same replacement.
        SW.Write("!!CommandText!!" & m_CommandText.Replace(vbCrLf, "<br///>") & vbCrLf)
        SW.Write("!!PowerShellText!!" & m_PowerShellText.Replace(vbCrLf, "<br///>") & vbCrLf)

        SW.Write("!!ConnectionProfileName!!" & _ConnectionProfileName & vbCrLf)

        ' Insights is read through the Me.Insights property rather than a backing field, so what
        ' gets stored is whatever that getter returns.
        SW.Write("!!Insights!!" & Me.Insights & vbCrLf)
        SW.Write("!!InsightsDateLabel!!" & _InsightsDateLabel & vbCrLf)
        SW.Write("!!InsightsDataDuration!!" & _InsightsDataDuration & vbCrLf)
        SW.Write("!!InsightsDataLocation!!" & _InsightsDataLocation & vbCrLf)
        ' AnalysisBridgitSettings is given the same open writer and the string
        ' "AnalysisBridgitSettings". Whatever it writes lands between the Insights lines and the
        ' DataStorage line. The call must stay before SW.Close and between the start and end
        ' markers.
        AnalysisBridgitSettings.WriteLine(SW, "AnalysisBridgitSettings")

        ' Data storage is written as two parallel groups, details then summary. Each group has an
        ' on/off line followed by Append, Connection and Table.
        SW.Write("!!DataStorage!!" & _DataStorage & vbCrLf)
        SW.Write("!!DataWarehouseDetails!!" & _DataWarehouseDetails & vbCrLf)
        SW.Write("!!DataWarehouseDetailsAppend!!" & _DataWarehouseDetailsAppend & vbCrLf)
        SW.Write("!!DataWarehouseDetailsConnection!!" & _DataWarehouseDetailsConnection & vbCrLf)
        SW.Write("!!DataWarehouseDetailsTable!!" & _DataWarehouseDetailsTable & vbCrLf)

        SW.Write("!!DataWarehouseSummary!!" & _DataWarehouseSummary & vbCrLf)
        SW.Write("!!DataWarehouseSummaryAppend!!" & _DataWarehouseSummaryAppend & vbCrLf)
        SW.Write("!!DataWarehouseSummaryConnection!!" & _DataWarehouseSummaryConnection & vbCrLf)
        SW.Write("!!DataWarehouseSummaryTable!!" & _DataWarehouseSummaryTable & vbCrLf)

        Dim GetParamList As String

        For i = 0 To m_Parameters.Count - 1
            Dim Param As ViewParameter = m_Parameters.Item(i)
            ' GetParamList is declared outside the loop, so it must be cleared for every
            ' parameter. Without this, one parameter's value list would run on into the next
            ' one's.
            GetParamList = ""
            ' Entries that are Nothing are skipped and no line is written for them. The file can
            ' therefore hold fewer Parameter lines than m_Parameters.Count, and a parameter's
            ' index in the collection is not recorded.
            If Not Param Is Nothing Then
                ' Each entry is written as "Value||Description", and entries are separated by ","
                ' with none after the last. Two entries (1, "One") and (2, "Two") give
                ' "1||One,2||Two". An empty ValueList leaves this field empty, so the line shows
                ' "!!!!" at that position.
                For y = 0 To Param.ValueList.Count - 1
                    If y = Param.ValueList.Count - 1 Then
                        GetParamList = GetParamList & Param.ValueList.Item(y).Value & "||" & Param.ValueList.Item(y).Description
                    Else
                        GetParamList = GetParamList & Param.ValueList.Item(y).Value & "||" & Param.ValueList.Item(y).Description & ","
                    End If
                Next
                ' Each parameter takes one line whose fields are joined by "!!", the same marker
                ' that wraps the key. A split on "!!" gives an empty piece, then "Parameter", then
                ' 34 values in the fixed order shown, from Name to
                ' QueryOverride_ParameterOverrideValue. New fields belong at the end so existing
                ' positions stay the same. DynamicQuery, EnabledByExpression and the three
                ' query-override texts have CRLF replaced with "<br/>". This is a different token
                ' from the "<br///>" used for the mail and command text, and each must be restored
                ' with its own token.
                SW.Write("!!Parameter!!" & Param.Name & "!!" & Param.Type & "!!" & Param.Dynamic & "!!" & Param.DefaultValue & "!!" &
                         GetParamList & "!!" & Param.DynamicQuery.Replace(vbCrLf, "<br/>") & "!!" & Param.DataType & "!!" & Param.ObjectIdentifier &
                         "!!" & Param.Description & "!!" & Param.PromptPage & "!!" & Param.Order & "!!" & Param.Enabled & "!!" & Param.VariableFilter &
                         "!!" & Param.AllowSuppressSQL & "!!" & Param.SQLStatement & "!!" & Param.SuppressValue & "!!" & Param.Required & "!!" & Param.EnabledByParameter &
                         "!!" & Param.ParameterValue & "!!" & Param.DialogType & "!!" & Param.Value & "!!" & Param.DateTimePickerType & "!!" & Param.DateFormat &
                         "!!" & Param.TimeFormat & "!!" & Param.DefaultQueryValue & "!!" & Param.ResetOnSearch & "!!" & Param.DynamicDefaultValue & "!!" &
                         Param.EnabledByExpression.Replace(vbCrLf, "<br/>") & "!!" & Param.RestrictList & "!!" & Param.QueryOverride_Enabled & "!!" &
                         Param.QueryOverride_Dynamic & "!!" & Param.QueryOverride_Value.Replace(vbCrLf, "<br/>") & "!!" &
                         Param.QueryOverride_ParameterOverride.Replace(vbCrLf, "<br/>") & "!!" &
                         Param.QueryOverride_ParameterOverrideValue.Replace(vbCrLf, "<br/>") & vbCrLf)
            End If
        Next

        ' The combined export has its own set of keys. It includes ShowGridLines, and after the
        ' order it has on/off lines for Details, Summary, Pivot and Chart but none for Gauge. It
        ' has no DateValue line, unlike the output sections below.
        SW.Write("!!CombinedExport_Enabled!!" & m_CombinedExport.Enabled & vbCrLf)
        SW.Write("!!CombinedExport_ShowGridLines!!" & m_CombinedExport.ShowGridLines & vbCrLf)
        SW.Write("!!CombinedExport_FileName!!" & m_CombinedExport.FileName & vbCrLf)
        SW.Write("!!CombinedExport_ExportLocation!!" & m_CombinedExport.ExportLocation & vbCrLf)
        SW.Write("!!CombinedExport_AddDateAfter!!" & m_CombinedExport.AddDateAfter & vbCrLf)
        SW.Write("!!CombinedExport_AddDateBefore!!" & m_CombinedExport.AddDateBefore & vbCrLf)
        SW.Write("!!CombinedExport_DateFormat!!" & m_CombinedExport.DateFormat & vbCrLf)

        Dim Order As String = ""

        ' Joins the order items with "||" and adds none after the last. An order of "Details" then
        ' "Chart" gives "Details||Chart". An empty Order writes an empty value after the key.
        For i As Integer = 0 To m_CombinedExport.Order.Count - 1
            If i = m_CombinedExport.Order.Count - 1 Then
                Order += m_CombinedExport.Order.Item(i)
            Else
                Order += m_CombinedExport.Order.Item(i) & "||"
            End If
        Next

        SW.Write("!!CombinedExport_Order!!" & Order & vbCrLf)
        SW.Write("!!CombinedExport_Details!!" & m_CombinedExport.Details & vbCrLf)
        SW.Write("!!CombinedExport_Summary!!" & m_CombinedExport.Summary & vbCrLf)
        SW.Write("!!CombinedExport_Pivot!!" & m_CombinedExport.Pivot & vbCrLf)
        SW.Write("!!CombinedExport_Chart!!" & m_CombinedExport.Chart & vbCrLf)

        ' Each output section begins with its naming and location lines. It then has one line per
        ' export format in the order CSV, DOCX, HTML, Image, MHT, PDF, RTF, Text, XLS, XLSX, each
        ' starting with that format's Enabled flag. The finished report has no UsePreviewExport
        ' line. It ends with Printer and EnablePrint, which no other section has.
        SW.Write("!!FinishedReport_Enabled!!" & m_FinishedReport.Enabled & vbCrLf)
        SW.Write("!!FinishedReport_FileName!!" & m_FinishedReport.FileName & vbCrLf)
        SW.Write("!!FinishedReport_ExportLocation!!" & m_FinishedReport.ExportLocation & vbCrLf)
        SW.Write("!!FinishedReport_AddDateAfter!!" & m_FinishedReport.AddDateAfter & vbCrLf)
        SW.Write("!!FinishedReport_AddDateBefore!!" & m_FinishedReport.AddDateBefore & vbCrLf)
        SW.Write("!!FinishedReport_DateValue!!" & m_FinishedReport.DateValue & vbCrLf)
        SW.Write("!!FinishedReport_DateFormat!!" & m_FinishedReport.DateFormat & vbCrLf)

        ' On the CSV line only the separator is escaped. A "|" separator is written as "PIPE"
        ' because the fields on this line are joined with "||". With Enabled True, quoting True
        ' and separator "|", the raw line would start "True||True|||..." and a split on "||" could
        ' not tell the separator from the joins. Escaped, it reads "True||True||PIPE||...", and
        ' the reader has to turn "PIPE" back into "|". After Enabled, the options on every format
        ' line are in alphabetical order of their names. Adding an option in its alphabetical
        ' place shifts every later position, so the reader must change with it.
        SW.Write("!!FinishedReport_CSV!!" & m_FinishedReport.CSV.Enabled & "||" & m_FinishedReport.CSV.Options.QuoteStringsWithSeparators & "||" & m_FinishedReport.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_FinishedReport.CSV.Options.SkipEmptyColumns & "||" & m_FinishedReport.CSV.Options.SkipEmptyRows & "||" & m_FinishedReport.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!FinishedReport_DOCX!!" & m_FinishedReport.DOCX.Enabled & "||" & m_FinishedReport.DOCX.Options.AllowFloatingPictures & "||" & m_FinishedReport.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_FinishedReport.DOCX.Options.ExportMode & "||" & m_FinishedReport.DOCX.Options.ExportPageBreaks & "||" & m_FinishedReport.DOCX.Options.ExportWatermarks & "||" & m_FinishedReport.DOCX.Options.KeepRowHeight & "||" & m_FinishedReport.DOCX.Options.PageRange & "||" & m_FinishedReport.DOCX.Options.RasterizationResolution & "||" & m_FinishedReport.DOCX.Options.RasterizeImages & "||" & m_FinishedReport.DOCX.Options.TableLayout & vbCrLf)
        ' Document-property fields differ by format. DOCX has Author, Category, Comments,
        ' Keywords, Subject and Title. PDF has Application, Author, Keywords, Producer, Subject
        ' and Title. XLS and XLSX have Application, Author, Category, Comments, Company, Subject,
        ' Tags and Title. All of them are free text joined with "||".
        SW.Write("!!FinishedReport_DOCX_Document!!" & m_FinishedReport.DOCX.Options.DocumentOptions.Author & "||" & m_FinishedReport.DOCX.Options.DocumentOptions.Category & "||" & m_FinishedReport.DOCX.Options.DocumentOptions.Comments & "||" & m_FinishedReport.DOCX.Options.DocumentOptions.Keywords & "||" & m_FinishedReport.DOCX.Options.DocumentOptions.Subject & "||" & m_FinishedReport.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' PageBorderColor is stored as Color.Name. That is a known color's name such as "Black",
        ' or eight hex ARGB digits for a color built from component values. The reader has to
        ' handle both forms.
        SW.Write("!!FinishedReport_HTML!!" & m_FinishedReport.HTML.Enabled & "||" & m_FinishedReport.HTML.Options.AllowURLsWithJSContent & "||" & m_FinishedReport.HTML.Options.CharacterSet & "||" & m_FinishedReport.HTML.Options.EmbedImagesInHTML & "||" & m_FinishedReport.HTML.Options.ExportMode & "||" & m_FinishedReport.HTML.Options.ExportWatermarks & "||" & m_FinishedReport.HTML.Options.InlineCss & "||" & m_FinishedReport.HTML.Options.PageBorderColor.Name & "||" & m_FinishedReport.HTML.Options.PageBorderWidth & "||" & m_FinishedReport.HTML.Options.PageRange & "||" & m_FinishedReport.HTML.Options.RasterizationResolution & "||" & m_FinishedReport.HTML.Options.RemoveSecondarySymbols & "||" & m_FinishedReport.HTML.Options.TableLayout & "||" & m_FinishedReport.HTML.Options.Title & "||" & m_FinishedReport.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Format is written through ToString, so the image format appears as its text form rather
        ' than through the & conversion used for every other value on these lines.
        SW.Write("!!FinishedReport_Image!!" & m_FinishedReport.Image.Enabled & "||" & m_FinishedReport.Image.Options.ExportMode & "||" & m_FinishedReport.Image.Options.Format.ToString & "||" & m_FinishedReport.Image.Options.PageBorderColor.Name & "||" & m_FinishedReport.Image.Options.PageBorderWidth & "||" & m_FinishedReport.Image.Options.PageRange & "||" & m_FinishedReport.Image.Options.Resolution & "||" & m_FinishedReport.Image.Options.RetainBackgroundTransparency & "||" & m_FinishedReport.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!FinishedReport_MHT!!" & m_FinishedReport.MHT.Enabled & "||" & m_FinishedReport.MHT.Options.AllowURLsWithJSContent & "||" & m_FinishedReport.MHT.Options.CharacterSet & "||" & m_FinishedReport.MHT.Options.ExportMode & "||" & m_FinishedReport.MHT.Options.ExportWatermarks & "||" & m_FinishedReport.MHT.Options.InlineCss & "||" & m_FinishedReport.MHT.Options.PageBorderColor.Name & "||" & m_FinishedReport.MHT.Options.PageBorderWidth & "||" & m_FinishedReport.MHT.Options.PageRange & "||" & m_FinishedReport.MHT.Options.RasterizationResolution & "||" & m_FinishedReport.MHT.Options.RemoveSecondarySymbols & "||" & m_FinishedReport.MHT.Options.TableLayout & "||" & m_FinishedReport.MHT.Options.Title & "||" & m_FinishedReport.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!FinishedReport_PDF!!" & m_FinishedReport.PDF.Enabled & "||" & m_FinishedReport.PDF.Options.AdditionalMetadata & "||" & m_FinishedReport.PDF.Options.ConvertImagesToJpeg & "||" & m_FinishedReport.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_FinishedReport.PDF.Options.ImageQuality & "||" & m_FinishedReport.PDF.Options.NeverEmbeddedFonts & "||" & m_FinishedReport.PDF.Options.PageRange & "||" & m_FinishedReport.PDF.Options.PdfACompatibility & "||" & m_FinishedReport.PDF.Options.RasterizationResolution & "||" & m_FinishedReport.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!FinishedReport_PDF_Document!!" & m_FinishedReport.PDF.Options.DocumentOptions.Application & "||" & m_FinishedReport.PDF.Options.DocumentOptions.Author & "||" & m_FinishedReport.PDF.Options.DocumentOptions.Keywords & "||" & m_FinishedReport.PDF.Options.DocumentOptions.Producer & "||" & m_FinishedReport.PDF.Options.DocumentOptions.Subject & "||" & m_FinishedReport.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' Each PDF password is passed through AES.AES_Encrypt together with
        ' Environment.MachineName and True, and the returned text is what is written. The field
        ' order is EncryptionLevel, open password, permissions password. Every PDF, XLS and XLSX
        ' password in every output section below goes through the same call with the same
        ' arguments.
        SW.Write("!!FinishedReport_PDF_PasswordSecurity!!" & m_FinishedReport.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_FinishedReport.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The permission flags are written in the order EnableScreenReaders, ChangingPermissions,
        ' EnableCopying, PrintingPermissions. They use their own key, apart from the password
        ' line.
        SW.Write("!!FinishedReport_PDF_PasswordSecurityPermissions!!" & m_FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!FinishedReport_RTF!!" & m_FinishedReport.RTF.Enabled & "||" & m_FinishedReport.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_FinishedReport.RTF.Options.ExportMode & "||" & m_FinishedReport.RTF.Options.ExportPageBreaks & "||" & m_FinishedReport.RTF.Options.ExportWatermarks & "||" & m_FinishedReport.RTF.Options.KeepRowHeight & "||" & m_FinishedReport.RTF.Options.PageRange & "||" & m_FinishedReport.RTF.Options.RasterizationResolution & vbCrLf)

        ' The text export stores Encoding.EncodingName, which is the display name (for UTF-8,
        ' "Unicode (UTF-8)"), not the WebName or the code page. The reader must map that display
        ' name back to an Encoding. The separator gets the same "|" to "PIPE" replacement as the
        ' CSV line.
        SW.Write("!!FinishedReport_Text!!" & m_FinishedReport.Text.Enabled & "||" & m_FinishedReport.Text.Options.Encoding.EncodingName & "||" & m_FinishedReport.Text.Options.QuoteStringsWithSeparators & "||" & m_FinishedReport.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_FinishedReport.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!FinishedReport_XLS!!" & m_FinishedReport.XLS.Enabled & "||" & m_FinishedReport.XLS.Options.ExportHyperlinks & "||" & m_FinishedReport.XLS.Options.ExportMode & "||" & m_FinishedReport.XLS.Options.FitToPrintedPageHeight & "||" & m_FinishedReport.XLS.Options.FitToPrintedPageWidth & "||" & m_FinishedReport.XLS.Options.IgnoreErrors & "||" & m_FinishedReport.XLS.Options.PageRange & "||" & m_FinishedReport.XLS.Options.RasterizationResolution & "||" & m_FinishedReport.XLS.Options.RasterizeImages & "||" & m_FinishedReport.XLS.Options.RawDataMode & "||" & m_FinishedReport.XLS.Options.RightToLeftDocument & "||" & m_FinishedReport.XLS.Options.SheetName & "||" & m_FinishedReport.XLS.Options.ShowGridLines & "||" & m_FinishedReport.XLS.Options.Suppress256ColumnsWarning & "||" & m_FinishedReport.XLS.Options.Suppress65536RowsWarning & "||" & m_FinishedReport.XLS.Options.TextExportMode & "||" & m_FinishedReport.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!FinishedReport_XLS_Document!!" & m_FinishedReport.XLS.Options.DocumentOptions.Application & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Author & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Category & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Comments & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Company & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Subject & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Tags & "||" & m_FinishedReport.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' The XLS and XLSX encryption lines put the encrypted password first and the encryption
        ' Type second. This is the reverse of the PDF line, where the level comes before the
        ' passwords.
        SW.Write("!!FinishedReport_XLS_Encryption!!" & AES.AES_Encrypt(m_FinishedReport.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_FinishedReport.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' The XLSX line has 43 fields: Enabled followed by 42 options in alphabetical order,
        ' ending with TextExportMode and UnboundExpressionExportMode. It is the longest line in
        ' the block, so any miscount shifts every later value.
        SW.Write("!!FinishedReport_XLSX!!" & m_FinishedReport.XLSX.Enabled & "||" & m_FinishedReport.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_FinishedReport.XLSX.Options.AllowCellMerge & "||" & m_FinishedReport.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_FinishedReport.XLSX.Options.AllowConditionalFormatting & "||" & m_FinishedReport.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_FinishedReport.XLSX.Options.AllowFixedColumns & "||" & m_FinishedReport.XLSX.Options.AllowGrouping & "||" & m_FinishedReport.XLSX.Options.AllowHyperLinks & "||" & m_FinishedReport.XLSX.Options.AllowLookupValues & "||" & m_FinishedReport.XLSX.Options.AllowSortingAndFiltering & "||" & m_FinishedReport.XLSX.Options.AllowSparklines & "||" & m_FinishedReport.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_FinishedReport.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_FinishedReport.XLSX.Options.BandedLayoutMode & "||" & m_FinishedReport.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_FinishedReport.XLSX.Options.ExportHyperlinks & "||" & m_FinishedReport.XLSX.Options.ExportMode & "||" & m_FinishedReport.XLSX.Options.ExportType & "||" & m_FinishedReport.XLSX.Options.FitToPrintedPageHeight & "||" & m_FinishedReport.XLSX.Options.FitToPrintedPageWidth & "||" & m_FinishedReport.XLSX.Options.GroupState & "||" & m_FinishedReport.XLSX.Options.IgnoreErrors & "||" & m_FinishedReport.XLSX.Options.LayoutMode & "||" & m_FinishedReport.XLSX.Options.PageRange & "||" & m_FinishedReport.XLSX.Options.RasterizationResolution & "||" & m_FinishedReport.XLSX.Options.RasterizeImages & "||" & m_FinishedReport.XLSX.Options.RawDataMode & "||" & m_FinishedReport.XLSX.Options.RightToLeftDocument & "||" & m_FinishedReport.XLSX.Options.SheetName & "||" & m_FinishedReport.XLSX.Options.ShowBandHeaders & "||" & m_FinishedReport.XLSX.Options.ShowColumnHeaders & "||" & m_FinishedReport.XLSX.Options.ShowGridLines & "||" & m_FinishedReport.XLSX.Options.ShowGroupSummaries & "||" & m_FinishedReport.XLSX.Options.ShowPageTitle & "||" & m_FinishedReport.XLSX.Options.ShowTotalSummaries & "||" & m_FinishedReport.XLSX.Options.SummaryCountBlankCells & "||" & m_FinishedReport.XLSX.Options.SuppressEmptyStrings & "||" & m_FinishedReport.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_FinishedReport.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_FinishedReport.XLSX.Options.SuppressMaxRowsWarning & "||" & m_FinishedReport.XLSX.Options.TextExportMode & "||" & m_FinishedReport.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!FinishedReport_XLSX_Document!!" & m_FinishedReport.XLSX.Options.DocumentOptions.Application & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Author & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Category & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Comments & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Company & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Subject & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Tags & "||" & m_FinishedReport.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!FinishedReport_XLSX_Encryption!!" & AES.AES_Encrypt(m_FinishedReport.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_FinishedReport.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The printer name and the print flag are stored only for the finished report. No other
        ' output section writes these keys.
        SW.Write("!!FinishedReport_Printer!!" & m_FinishedReport.Printer & vbCrLf)
        SW.Write("!!FinishedReport_EnablePrint!!" & m_FinishedReport.EnablePrint & vbCrLf)

        ' Details, Summary and Pivot have a UsePreviewExport line right after Enabled; Gauge and
        ' Chart do not. Otherwise the format lines match the finished report's field for field. A
        ' change to one format's field list has to be repeated in all six sections: finished
        ' report, Details, Summary, Pivot, Gauge and Chart.
        SW.Write("!!Details_Enabled!!" & m_Details.Enabled & vbCrLf)
        SW.Write("!!Details_UsePreviewExport!!" & m_Details.UsePreviewExport & vbCrLf)
        SW.Write("!!Details_FileName!!" & m_Details.FileName & vbCrLf)
        SW.Write("!!Details_ExportLocation!!" & m_Details.ExportLocation & vbCrLf)
        SW.Write("!!Details_AddDateAfter!!" & m_Details.AddDateAfter & vbCrLf)
        SW.Write("!!Details_AddDateBefore!!" & m_Details.AddDateBefore & vbCrLf)
        SW.Write("!!Details_DateValue!!" & m_Details.DateValue & vbCrLf)
        SW.Write("!!Details_DateFormat!!" & m_Details.DateFormat & vbCrLf)

        SW.Write("!!Details_CSV!!" & m_Details.CSV.Enabled & "||" & m_Details.CSV.Options.QuoteStringsWithSeparators & "||" & m_Details.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_Details.CSV.Options.SkipEmptyColumns & "||" & m_Details.CSV.Options.SkipEmptyRows & "||" & m_Details.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!Details_DOCX!!" & m_Details.DOCX.Enabled & "||" & m_Details.DOCX.Options.AllowFloatingPictures & "||" & m_Details.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_Details.DOCX.Options.ExportMode & "||" & m_Details.DOCX.Options.ExportPageBreaks & "||" & m_Details.DOCX.Options.ExportWatermarks & "||" & m_Details.DOCX.Options.KeepRowHeight & "||" & m_Details.DOCX.Options.PageRange & "||" & m_Details.DOCX.Options.RasterizationResolution & "||" & m_Details.DOCX.Options.RasterizeImages & "||" & m_Details.DOCX.Options.TableLayout & vbCrLf)
        SW.Write("!!Details_DOCX_Document!!" & m_Details.DOCX.Options.DocumentOptions.Author & "||" & m_Details.DOCX.Options.DocumentOptions.Category & "||" & m_Details.DOCX.Options.DocumentOptions.Comments & "||" & m_Details.DOCX.Options.DocumentOptions.Keywords & "||" & m_Details.DOCX.Options.DocumentOptions.Subject & "||" & m_Details.DOCX.Options.DocumentOptions.Title & vbCrLf)

        SW.Write("!!Details_HTML!!" & m_Details.HTML.Enabled & "||" & m_Details.HTML.Options.AllowURLsWithJSContent & "||" & m_Details.HTML.Options.CharacterSet & "||" & m_Details.HTML.Options.EmbedImagesInHTML & "||" & m_Details.HTML.Options.ExportMode & "||" & m_Details.HTML.Options.ExportWatermarks & "||" & m_Details.HTML.Options.InlineCss & "||" & m_Details.HTML.Options.PageBorderColor.Name & "||" & m_Details.HTML.Options.PageBorderWidth & "||" & m_Details.HTML.Options.PageRange & "||" & m_Details.HTML.Options.RasterizationResolution & "||" & m_Details.HTML.Options.RemoveSecondarySymbols & "||" & m_Details.HTML.Options.TableLayout & "||" & m_Details.HTML.Options.Title & "||" & m_Details.HTML.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Details_Image!!" & m_Details.Image.Enabled & "||" & m_Details.Image.Options.ExportMode & "||" & m_Details.Image.Options.Format.ToString & "||" & m_Details.Image.Options.PageBorderColor.Name & "||" & m_Details.Image.Options.PageBorderWidth & "||" & m_Details.Image.Options.PageRange & "||" & m_Details.Image.Options.Resolution & "||" & m_Details.Image.Options.RetainBackgroundTransparency & "||" & m_Details.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!Details_MHT!!" & m_Details.MHT.Enabled & "||" & m_Details.MHT.Options.AllowURLsWithJSContent & "||" & m_Details.MHT.Options.CharacterSet & "||" & m_Details.MHT.Options.ExportMode & "||" & m_Details.MHT.Options.ExportWatermarks & "||" & m_Details.MHT.Options.InlineCss & "||" & m_Details.MHT.Options.PageBorderColor.Name & "||" & m_Details.MHT.Options.PageBorderWidth & "||" & m_Details.MHT.Options.PageRange & "||" & m_Details.MHT.Options.RasterizationResolution & "||" & m_Details.MHT.Options.RemoveSecondarySymbols & "||" & m_Details.MHT.Options.TableLayout & "||" & m_Details.MHT.Options.Title & "||" & m_Details.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Details_PDF!!" & m_Details.PDF.Enabled & "||" & m_Details.PDF.Options.AdditionalMetadata & "||" & m_Details.PDF.Options.ConvertImagesToJpeg & "||" & m_Details.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_Details.PDF.Options.ImageQuality & "||" & m_Details.PDF.Options.NeverEmbeddedFonts & "||" & m_Details.PDF.Options.PageRange & "||" & m_Details.PDF.Options.PdfACompatibility & "||" & m_Details.PDF.Options.RasterizationResolution & "||" & m_Details.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Details_PDF_Document!!" & m_Details.PDF.Options.DocumentOptions.Application & "||" & m_Details.PDF.Options.DocumentOptions.Author & "||" & m_Details.PDF.Options.DocumentOptions.Keywords & "||" & m_Details.PDF.Options.DocumentOptions.Producer & "||" & m_Details.PDF.Options.DocumentOptions.Subject & "||" & m_Details.PDF.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Details_PDF_PasswordSecurity!!" & m_Details.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_Details.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_Details.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        SW.Write("!!Details_PDF_PasswordSecurityPermissions!!" & m_Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!Details_RTF!!" & m_Details.RTF.Enabled & "||" & m_Details.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_Details.RTF.Options.ExportMode & "||" & m_Details.RTF.Options.ExportPageBreaks & "||" & m_Details.RTF.Options.ExportWatermarks & "||" & m_Details.RTF.Options.KeepRowHeight & "||" & m_Details.RTF.Options.PageRange & "||" & m_Details.RTF.Options.RasterizationResolution & vbCrLf)

        SW.Write("!!Details_Text!!" & m_Details.Text.Enabled & "||" & m_Details.Text.Options.Encoding.EncodingName & "||" & m_Details.Text.Options.QuoteStringsWithSeparators & "||" & m_Details.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_Details.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!Details_XLS!!" & m_Details.XLS.Enabled & "||" & m_Details.XLS.Options.ExportHyperlinks & "||" & m_Details.XLS.Options.ExportMode & "||" & m_Details.XLS.Options.FitToPrintedPageHeight & "||" & m_Details.XLS.Options.FitToPrintedPageWidth & "||" & m_Details.XLS.Options.IgnoreErrors & "||" & m_Details.XLS.Options.PageRange & "||" & m_Details.XLS.Options.RasterizationResolution & "||" & m_Details.XLS.Options.RasterizeImages & "||" & m_Details.XLS.Options.RawDataMode & "||" & m_Details.XLS.Options.RightToLeftDocument & "||" & m_Details.XLS.Options.SheetName & "||" & m_Details.XLS.Options.ShowGridLines & "||" & m_Details.XLS.Options.Suppress256ColumnsWarning & "||" & m_Details.XLS.Options.Suppress65536RowsWarning & "||" & m_Details.XLS.Options.TextExportMode & "||" & m_Details.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Details_XLS_Document!!" & m_Details.XLS.Options.DocumentOptions.Application & "||" & m_Details.XLS.Options.DocumentOptions.Author & "||" & m_Details.XLS.Options.DocumentOptions.Category & "||" & m_Details.XLS.Options.DocumentOptions.Comments & "||" & m_Details.XLS.Options.DocumentOptions.Company & "||" & m_Details.XLS.Options.DocumentOptions.Subject & "||" & m_Details.XLS.Options.DocumentOptions.Tags & "||" & m_Details.XLS.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Details_XLS_Encryption!!" & AES.AES_Encrypt(m_Details.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Details.XLS.Options.EncryptionOptions.Type & vbCrLf)

        SW.Write("!!Details_XLSX!!" & m_Details.XLSX.Enabled & "||" & m_Details.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_Details.XLSX.Options.AllowCellMerge & "||" & m_Details.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_Details.XLSX.Options.AllowConditionalFormatting & "||" & m_Details.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_Details.XLSX.Options.AllowFixedColumns & "||" & m_Details.XLSX.Options.AllowGrouping & "||" & m_Details.XLSX.Options.AllowHyperLinks & "||" & m_Details.XLSX.Options.AllowLookupValues & "||" & m_Details.XLSX.Options.AllowSortingAndFiltering & "||" & m_Details.XLSX.Options.AllowSparklines & "||" & m_Details.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_Details.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_Details.XLSX.Options.BandedLayoutMode & "||" & m_Details.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_Details.XLSX.Options.ExportHyperlinks & "||" & m_Details.XLSX.Options.ExportMode & "||" & m_Details.XLSX.Options.ExportType & "||" & m_Details.XLSX.Options.FitToPrintedPageHeight & "||" & m_Details.XLSX.Options.FitToPrintedPageWidth & "||" & m_Details.XLSX.Options.GroupState & "||" & m_Details.XLSX.Options.IgnoreErrors & "||" & m_Details.XLSX.Options.LayoutMode & "||" & m_Details.XLSX.Options.PageRange & "||" & m_Details.XLSX.Options.RasterizationResolution & "||" & m_Details.XLSX.Options.RasterizeImages & "||" & m_Details.XLSX.Options.RawDataMode & "||" & m_Details.XLSX.Options.RightToLeftDocument & "||" & m_Details.XLSX.Options.SheetName & "||" & m_Details.XLSX.Options.ShowBandHeaders & "||" & m_Details.XLSX.Options.ShowColumnHeaders & "||" & m_Details.XLSX.Options.ShowGridLines & "||" & m_Details.XLSX.Options.ShowGroupSummaries & "||" & m_Details.XLSX.Options.ShowPageTitle & "||" & m_Details.XLSX.Options.ShowTotalSummaries & "||" & m_Details.XLSX.Options.SummaryCountBlankCells & "||" & m_Details.XLSX.Options.SuppressEmptyStrings & "||" & m_Details.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_Details.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_Details.XLSX.Options.SuppressMaxRowsWarning & "||" & m_Details.XLSX.Options.TextExportMode & "||" & m_Details.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Details_XLSX_Document!!" & m_Details.XLSX.Options.DocumentOptions.Application & "||" & m_Details.XLSX.Options.DocumentOptions.Author & "||" & m_Details.XLSX.Options.DocumentOptions.Category & "||" & m_Details.XLSX.Options.DocumentOptions.Comments & "||" & m_Details.XLSX.Options.DocumentOptions.Company & "||" & m_Details.XLSX.Options.DocumentOptions.Subject & "||" & m_Details.XLSX.Options.DocumentOptions.Tags & "||" & m_Details.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Details_XLSX_Encryption!!" & AES.AES_Encrypt(m_Details.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Details.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The Summary section has the same layout as Details, key for key, with the prefix
        ' "Summary_".
        SW.Write("!!Summary_Enabled!!" & m_Summary.Enabled & vbCrLf)
        SW.Write("!!Summary_UsePreviewExport!!" & m_Summary.UsePreviewExport & vbCrLf)
        SW.Write("!!Summary_FileName!!" & m_Summary.FileName & vbCrLf)
        SW.Write("!!Summary_ExportLocation!!" & m_Summary.ExportLocation & vbCrLf)
        SW.Write("!!Summary_AddDateAfter!!" & m_Summary.AddDateAfter & vbCrLf)
        SW.Write("!!Summary_AddDateBefore!!" & m_Summary.AddDateBefore & vbCrLf)
        SW.Write("!!Summary_DateValue!!" & m_Summary.DateValue & vbCrLf)
        SW.Write("!!Summary_DateFormat!!" & m_Summary.DateFormat & vbCrLf)

        SW.Write("!!Summary_CSV!!" & m_Summary.CSV.Enabled & "||" & m_Summary.CSV.Options.QuoteStringsWithSeparators & "||" & m_Summary.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_Summary.CSV.Options.SkipEmptyColumns & "||" & m_Summary.CSV.Options.SkipEmptyRows & "||" & m_Summary.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!Summary_DOCX!!" & m_Summary.DOCX.Enabled & "||" & m_Summary.DOCX.Options.AllowFloatingPictures & "||" & m_Summary.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_Summary.DOCX.Options.ExportMode & "||" & m_Summary.DOCX.Options.ExportPageBreaks & "||" & m_Summary.DOCX.Options.ExportWatermarks & "||" & m_Summary.DOCX.Options.KeepRowHeight & "||" & m_Summary.DOCX.Options.PageRange & "||" & m_Summary.DOCX.Options.RasterizationResolution & "||" & m_Summary.DOCX.Options.RasterizeImages & "||" & m_Summary.DOCX.Options.TableLayout & vbCrLf)
        SW.Write("!!Summary_DOCX_Document!!" & m_Summary.DOCX.Options.DocumentOptions.Author & "||" & m_Summary.DOCX.Options.DocumentOptions.Category & "||" & m_Summary.DOCX.Options.DocumentOptions.Comments & "||" & m_Summary.DOCX.Options.DocumentOptions.Keywords & "||" & m_Summary.DOCX.Options.DocumentOptions.Subject & "||" & m_Summary.DOCX.Options.DocumentOptions.Title & vbCrLf)

        SW.Write("!!Summary_HTML!!" & m_Summary.HTML.Enabled & "||" & m_Summary.HTML.Options.AllowURLsWithJSContent & "||" & m_Summary.HTML.Options.CharacterSet & "||" & m_Summary.HTML.Options.EmbedImagesInHTML & "||" & m_Summary.HTML.Options.ExportMode & "||" & m_Summary.HTML.Options.ExportWatermarks & "||" & m_Summary.HTML.Options.InlineCss & "||" & m_Summary.HTML.Options.PageBorderColor.Name & "||" & m_Summary.HTML.Options.PageBorderWidth & "||" & m_Summary.HTML.Options.PageRange & "||" & m_Summary.HTML.Options.RasterizationResolution & "||" & m_Summary.HTML.Options.RemoveSecondarySymbols & "||" & m_Summary.HTML.Options.TableLayout & "||" & m_Summary.HTML.Options.Title & "||" & m_Summary.HTML.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Summary_Image!!" & m_Summary.Image.Enabled & "||" & m_Summary.Image.Options.ExportMode & "||" & m_Summary.Image.Options.Format.ToString & "||" & m_Summary.Image.Options.PageBorderColor.Name & "||" & m_Summary.Image.Options.PageBorderWidth & "||" & m_Summary.Image.Options.PageRange & "||" & m_Summary.Image.Options.Resolution & "||" & m_Summary.Image.Options.RetainBackgroundTransparency & "||" & m_Summary.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!Summary_MHT!!" & m_Summary.MHT.Enabled & "||" & m_Summary.MHT.Options.AllowURLsWithJSContent & "||" & m_Summary.MHT.Options.CharacterSet & "||" & m_Summary.MHT.Options.ExportMode & "||" & m_Summary.MHT.Options.ExportWatermarks & "||" & m_Summary.MHT.Options.InlineCss & "||" & m_Summary.MHT.Options.PageBorderColor.Name & "||" & m_Summary.MHT.Options.PageBorderWidth & "||" & m_Summary.MHT.Options.PageRange & "||" & m_Summary.MHT.Options.RasterizationResolution & "||" & m_Summary.MHT.Options.RemoveSecondarySymbols & "||" & m_Summary.MHT.Options.TableLayout & "||" & m_Summary.MHT.Options.Title & "||" & m_Summary.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Summary_PDF!!" & m_Summary.PDF.Enabled & "||" & m_Summary.PDF.Options.AdditionalMetadata & "||" & m_Summary.PDF.Options.ConvertImagesToJpeg & "||" & m_Summary.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_Summary.PDF.Options.ImageQuality & "||" & m_Summary.PDF.Options.NeverEmbeddedFonts & "||" & m_Summary.PDF.Options.PageRange & "||" & m_Summary.PDF.Options.PdfACompatibility & "||" & m_Summary.PDF.Options.RasterizationResolution & "||" & m_Summary.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Summary_PDF_Document!!" & m_Summary.PDF.Options.DocumentOptions.Application & "||" & m_Summary.PDF.Options.DocumentOptions.Author & "||" & m_Summary.PDF.Options.DocumentOptions.Keywords & "||" & m_Summary.PDF.Options.DocumentOptions.Producer & "||" & m_Summary.PDF.Options.DocumentOptions.Subject & "||" & m_Summary.PDF.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Summary_PDF_PasswordSecurity!!" & m_Summary.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_Summary.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_Summary.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        SW.Write("!!Summary_PDF_PasswordSecurityPermissions!!" & m_Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!Summary_RTF!!" & m_Summary.RTF.Enabled & "||" & m_Summary.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_Summary.RTF.Options.ExportMode & "||" & m_Summary.RTF.Options.ExportPageBreaks & "||" & m_Summary.RTF.Options.ExportWatermarks & "||" & m_Summary.RTF.Options.KeepRowHeight & "||" & m_Summary.RTF.Options.PageRange & "||" & m_Summary.RTF.Options.RasterizationResolution & vbCrLf)

        SW.Write("!!Summary_Text!!" & m_Summary.Text.Enabled & "||" & m_Summary.Text.Options.Encoding.EncodingName & "||" & m_Summary.Text.Options.QuoteStringsWithSeparators & "||" & m_Summary.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_Summary.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!Summary_XLS!!" & m_Summary.XLS.Enabled & "||" & m_Summary.XLS.Options.ExportHyperlinks & "||" & m_Summary.XLS.Options.ExportMode & "||" & m_Summary.XLS.Options.FitToPrintedPageHeight & "||" & m_Summary.XLS.Options.FitToPrintedPageWidth & "||" & m_Summary.XLS.Options.IgnoreErrors & "||" & m_Summary.XLS.Options.PageRange & "||" & m_Summary.XLS.Options.RasterizationResolution & "||" & m_Summary.XLS.Options.RasterizeImages & "||" & m_Summary.XLS.Options.RawDataMode & "||" & m_Summary.XLS.Options.RightToLeftDocument & "||" & m_Summary.XLS.Options.SheetName & "||" & m_Summary.XLS.Options.ShowGridLines & "||" & m_Summary.XLS.Options.Suppress256ColumnsWarning & "||" & m_Summary.XLS.Options.Suppress65536RowsWarning & "||" & m_Summary.XLS.Options.TextExportMode & "||" & m_Summary.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Summary_XLS_Document!!" & m_Summary.XLS.Options.DocumentOptions.Application & "||" & m_Summary.XLS.Options.DocumentOptions.Author & "||" & m_Summary.XLS.Options.DocumentOptions.Category & "||" & m_Summary.XLS.Options.DocumentOptions.Comments & "||" & m_Summary.XLS.Options.DocumentOptions.Company & "||" & m_Summary.XLS.Options.DocumentOptions.Subject & "||" & m_Summary.XLS.Options.DocumentOptions.Tags & "||" & m_Summary.XLS.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Summary_XLS_Encryption!!" & AES.AES_Encrypt(m_Summary.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Summary.XLS.Options.EncryptionOptions.Type & vbCrLf)

        SW.Write("!!Summary_XLSX!!" & m_Summary.XLSX.Enabled & "||" & m_Summary.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_Summary.XLSX.Options.AllowCellMerge & "||" & m_Summary.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_Summary.XLSX.Options.AllowConditionalFormatting & "||" & m_Summary.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_Summary.XLSX.Options.AllowFixedColumns & "||" & m_Summary.XLSX.Options.AllowGrouping & "||" & m_Summary.XLSX.Options.AllowHyperLinks & "||" & m_Summary.XLSX.Options.AllowLookupValues & "||" & m_Summary.XLSX.Options.AllowSortingAndFiltering & "||" & m_Summary.XLSX.Options.AllowSparklines & "||" & m_Summary.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_Summary.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_Summary.XLSX.Options.BandedLayoutMode & "||" & m_Summary.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_Summary.XLSX.Options.ExportHyperlinks & "||" & m_Summary.XLSX.Options.ExportMode & "||" & m_Summary.XLSX.Options.ExportType & "||" & m_Summary.XLSX.Options.FitToPrintedPageHeight & "||" & m_Summary.XLSX.Options.FitToPrintedPageWidth & "||" & m_Summary.XLSX.Options.GroupState & "||" & m_Summary.XLSX.Options.IgnoreErrors & "||" & m_Summary.XLSX.Options.LayoutMode & "||" & m_Summary.XLSX.Options.PageRange & "||" & m_Summary.XLSX.Options.RasterizationResolution & "||" & m_Summary.XLSX.Options.RasterizeImages & "||" & m_Summary.XLSX.Options.RawDataMode & "||" & m_Summary.XLSX.Options.RightToLeftDocument & "||" & m_Summary.XLSX.Options.SheetName & "||" & m_Summary.XLSX.Options.ShowBandHeaders & "||" & m_Summary.XLSX.Options.ShowColumnHeaders & "||" & m_Summary.XLSX.Options.ShowGridLines & "||" & m_Summary.XLSX.Options.ShowGroupSummaries & "||" & m_Summary.XLSX.Options.ShowPageTitle & "||" & m_Summary.XLSX.Options.ShowTotalSummaries & "||" & m_Summary.XLSX.Options.SummaryCountBlankCells & "||" & m_Summary.XLSX.Options.SuppressEmptyStrings & "||" & m_Summary.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_Summary.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_Summary.XLSX.Options.SuppressMaxRowsWarning & "||" & m_Summary.XLSX.Options.TextExportMode & "||" & m_Summary.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Summary_XLSX_Document!!" & m_Summary.XLSX.Options.DocumentOptions.Application & "||" & m_Summary.XLSX.Options.DocumentOptions.Author & "||" & m_Summary.XLSX.Options.DocumentOptions.Category & "||" & m_Summary.XLSX.Options.DocumentOptions.Comments & "||" & m_Summary.XLSX.Options.DocumentOptions.Company & "||" & m_Summary.XLSX.Options.DocumentOptions.Subject & "||" & m_Summary.XLSX.Options.DocumentOptions.Tags & "||" & m_Summary.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Summary_XLSX_Encryption!!" & AES.AES_Encrypt(m_Summary.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Summary.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The Pivot section has the same layout as Details, key for key, with the prefix "Pivot_".
        SW.Write("!!Pivot_Enabled!!" & m_Pivot.Enabled & vbCrLf)
        SW.Write("!!Pivot_UsePreviewExport!!" & m_Pivot.UsePreviewExport & vbCrLf)
        SW.Write("!!Pivot_FileName!!" & m_Pivot.FileName & vbCrLf)
        SW.Write("!!Pivot_ExportLocation!!" & m_Pivot.ExportLocation & vbCrLf)
        SW.Write("!!Pivot_AddDateAfter!!" & m_Pivot.AddDateAfter & vbCrLf)
        SW.Write("!!Pivot_AddDateBefore!!" & m_Pivot.AddDateBefore & vbCrLf)
        SW.Write("!!Pivot_DateValue!!" & m_Pivot.DateValue & vbCrLf)
        SW.Write("!!Pivot_DateFormat!!" & m_Pivot.DateFormat & vbCrLf)

        SW.Write("!!Pivot_CSV!!" & m_Pivot.CSV.Enabled & "||" & m_Pivot.CSV.Options.QuoteStringsWithSeparators & "||" & m_Pivot.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_Pivot.CSV.Options.SkipEmptyColumns & "||" & m_Pivot.CSV.Options.SkipEmptyRows & "||" & m_Pivot.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!Pivot_DOCX!!" & m_Pivot.DOCX.Enabled & "||" & m_Pivot.DOCX.Options.AllowFloatingPictures & "||" & m_Pivot.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_Pivot.DOCX.Options.ExportMode & "||" & m_Pivot.DOCX.Options.ExportPageBreaks & "||" & m_Pivot.DOCX.Options.ExportWatermarks & "||" & m_Pivot.DOCX.Options.KeepRowHeight & "||" & m_Pivot.DOCX.Options.PageRange & "||" & m_Pivot.DOCX.Options.RasterizationResolution & "||" & m_Pivot.DOCX.Options.RasterizeImages & "||" & m_Pivot.DOCX.Options.TableLayout & vbCrLf)
        SW.Write("!!Pivot_DOCX_Document!!" & m_Pivot.DOCX.Options.DocumentOptions.Author & "||" & m_Pivot.DOCX.Options.DocumentOptions.Category & "||" & m_Pivot.DOCX.Options.DocumentOptions.Comments & "||" & m_Pivot.DOCX.Options.DocumentOptions.Keywords & "||" & m_Pivot.DOCX.Options.DocumentOptions.Subject & "||" & m_Pivot.DOCX.Options.DocumentOptions.Title & vbCrLf)

        SW.Write("!!Pivot_HTML!!" & m_Pivot.HTML.Enabled & "||" & m_Pivot.HTML.Options.AllowURLsWithJSContent & "||" & m_Pivot.HTML.Options.CharacterSet & "||" & m_Pivot.HTML.Options.EmbedImagesInHTML & "||" & m_Pivot.HTML.Options.ExportMode & "||" & m_Pivot.HTML.Options.ExportWatermarks & "||" & m_Pivot.HTML.Options.InlineCss & "||" & m_Pivot.HTML.Options.PageBorderColor.Name & "||" & m_Pivot.HTML.Options.PageBorderWidth & "||" & m_Pivot.HTML.Options.PageRange & "||" & m_Pivot.HTML.Options.RasterizationResolution & "||" & m_Pivot.HTML.Options.RemoveSecondarySymbols & "||" & m_Pivot.HTML.Options.TableLayout & "||" & m_Pivot.HTML.Options.Title & "||" & m_Pivot.HTML.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Pivot_Image!!" & m_Pivot.Image.Enabled & "||" & m_Pivot.Image.Options.ExportMode & "||" & m_Pivot.Image.Options.Format.ToString & "||" & m_Pivot.Image.Options.PageBorderColor.Name & "||" & m_Pivot.Image.Options.PageBorderWidth & "||" & m_Pivot.Image.Options.PageRange & "||" & m_Pivot.Image.Options.Resolution & "||" & m_Pivot.Image.Options.RetainBackgroundTransparency & "||" & m_Pivot.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!Pivot_MHT!!" & m_Pivot.MHT.Enabled & "||" & m_Pivot.MHT.Options.AllowURLsWithJSContent & "||" & m_Pivot.MHT.Options.CharacterSet & "||" & m_Pivot.MHT.Options.ExportMode & "||" & m_Pivot.MHT.Options.ExportWatermarks & "||" & m_Pivot.MHT.Options.InlineCss & "||" & m_Pivot.MHT.Options.PageBorderColor.Name & "||" & m_Pivot.MHT.Options.PageBorderWidth & "||" & m_Pivot.MHT.Options.PageRange & "||" & m_Pivot.MHT.Options.RasterizationResolution & "||" & m_Pivot.MHT.Options.RemoveSecondarySymbols & "||" & m_Pivot.MHT.Options.TableLayout & "||" & m_Pivot.MHT.Options.Title & "||" & m_Pivot.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Pivot_PDF!!" & m_Pivot.PDF.Enabled & "||" & m_Pivot.PDF.Options.AdditionalMetadata & "||" & m_Pivot.PDF.Options.ConvertImagesToJpeg & "||" & m_Pivot.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_Pivot.PDF.Options.ImageQuality & "||" & m_Pivot.PDF.Options.NeverEmbeddedFonts & "||" & m_Pivot.PDF.Options.PageRange & "||" & m_Pivot.PDF.Options.PdfACompatibility & "||" & m_Pivot.PDF.Options.RasterizationResolution & "||" & m_Pivot.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Pivot_PDF_Document!!" & m_Pivot.PDF.Options.DocumentOptions.Application & "||" & m_Pivot.PDF.Options.DocumentOptions.Author & "||" & m_Pivot.PDF.Options.DocumentOptions.Keywords & "||" & m_Pivot.PDF.Options.DocumentOptions.Producer & "||" & m_Pivot.PDF.Options.DocumentOptions.Subject & "||" & m_Pivot.PDF.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Pivot_PDF_PasswordSecurity!!" & m_Pivot.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_Pivot.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_Pivot.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        SW.Write("!!Pivot_PDF_PasswordSecurityPermissions!!" & m_Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!Pivot_RTF!!" & m_Pivot.RTF.Enabled & "||" & m_Pivot.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_Pivot.RTF.Options.ExportMode & "||" & m_Pivot.RTF.Options.ExportPageBreaks & "||" & m_Pivot.RTF.Options.ExportWatermarks & "||" & m_Pivot.RTF.Options.KeepRowHeight & "||" & m_Pivot.RTF.Options.PageRange & "||" & m_Pivot.RTF.Options.RasterizationResolution & vbCrLf)

        SW.Write("!!Pivot_Text!!" & m_Pivot.Text.Enabled & "||" & m_Pivot.Text.Options.Encoding.EncodingName & "||" & m_Pivot.Text.Options.QuoteStringsWithSeparators & "||" & m_Pivot.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_Pivot.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!Pivot_XLS!!" & m_Pivot.XLS.Enabled & "||" & m_Pivot.XLS.Options.ExportHyperlinks & "||" & m_Pivot.XLS.Options.ExportMode & "||" & m_Pivot.XLS.Options.FitToPrintedPageHeight & "||" & m_Pivot.XLS.Options.FitToPrintedPageWidth & "||" & m_Pivot.XLS.Options.IgnoreErrors & "||" & m_Pivot.XLS.Options.PageRange & "||" & m_Pivot.XLS.Options.RasterizationResolution & "||" & m_Pivot.XLS.Options.RasterizeImages & "||" & m_Pivot.XLS.Options.RawDataMode & "||" & m_Pivot.XLS.Options.RightToLeftDocument & "||" & m_Pivot.XLS.Options.SheetName & "||" & m_Pivot.XLS.Options.ShowGridLines & "||" & m_Pivot.XLS.Options.Suppress256ColumnsWarning & "||" & m_Pivot.XLS.Options.Suppress65536RowsWarning & "||" & m_Pivot.XLS.Options.TextExportMode & "||" & m_Pivot.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Pivot_XLS_Document!!" & m_Pivot.XLS.Options.DocumentOptions.Application & "||" & m_Pivot.XLS.Options.DocumentOptions.Author & "||" & m_Pivot.XLS.Options.DocumentOptions.Category & "||" & m_Pivot.XLS.Options.DocumentOptions.Comments & "||" & m_Pivot.XLS.Options.DocumentOptions.Company & "||" & m_Pivot.XLS.Options.DocumentOptions.Subject & "||" & m_Pivot.XLS.Options.DocumentOptions.Tags & "||" & m_Pivot.XLS.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Pivot_XLS_Encryption!!" & AES.AES_Encrypt(m_Pivot.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Pivot.XLS.Options.EncryptionOptions.Type & vbCrLf)

        SW.Write("!!Pivot_XLSX!!" & m_Pivot.XLSX.Enabled & "||" & m_Pivot.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_Pivot.XLSX.Options.AllowCellMerge & "||" & m_Pivot.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_Pivot.XLSX.Options.AllowConditionalFormatting & "||" & m_Pivot.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_Pivot.XLSX.Options.AllowFixedColumns & "||" & m_Pivot.XLSX.Options.AllowGrouping & "||" & m_Pivot.XLSX.Options.AllowHyperLinks & "||" & m_Pivot.XLSX.Options.AllowLookupValues & "||" & m_Pivot.XLSX.Options.AllowSortingAndFiltering & "||" & m_Pivot.XLSX.Options.AllowSparklines & "||" & m_Pivot.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_Pivot.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_Pivot.XLSX.Options.BandedLayoutMode & "||" & m_Pivot.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_Pivot.XLSX.Options.ExportHyperlinks & "||" & m_Pivot.XLSX.Options.ExportMode & "||" & m_Pivot.XLSX.Options.ExportType & "||" & m_Pivot.XLSX.Options.FitToPrintedPageHeight & "||" & m_Pivot.XLSX.Options.FitToPrintedPageWidth & "||" & m_Pivot.XLSX.Options.GroupState & "||" & m_Pivot.XLSX.Options.IgnoreErrors & "||" & m_Pivot.XLSX.Options.LayoutMode & "||" & m_Pivot.XLSX.Options.PageRange & "||" & m_Pivot.XLSX.Options.RasterizationResolution & "||" & m_Pivot.XLSX.Options.RasterizeImages & "||" & m_Pivot.XLSX.Options.RawDataMode & "||" & m_Pivot.XLSX.Options.RightToLeftDocument & "||" & m_Pivot.XLSX.Options.SheetName & "||" & m_Pivot.XLSX.Options.ShowBandHeaders & "||" & m_Pivot.XLSX.Options.ShowColumnHeaders & "||" & m_Pivot.XLSX.Options.ShowGridLines & "||" & m_Pivot.XLSX.Options.ShowGroupSummaries & "||" & m_Pivot.XLSX.Options.ShowPageTitle & "||" & m_Pivot.XLSX.Options.ShowTotalSummaries & "||" & m_Pivot.XLSX.Options.SummaryCountBlankCells & "||" & m_Pivot.XLSX.Options.SuppressEmptyStrings & "||" & m_Pivot.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_Pivot.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_Pivot.XLSX.Options.SuppressMaxRowsWarning & "||" & m_Pivot.XLSX.Options.TextExportMode & "||" & m_Pivot.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Pivot_XLSX_Document!!" & m_Pivot.XLSX.Options.DocumentOptions.Application & "||" & m_Pivot.XLSX.Options.DocumentOptions.Author & "||" & m_Pivot.XLSX.Options.DocumentOptions.Category & "||" & m_Pivot.XLSX.Options.DocumentOptions.Comments & "||" & m_Pivot.XLSX.Options.DocumentOptions.Company & "||" & m_Pivot.XLSX.Options.DocumentOptions.Subject & "||" & m_Pivot.XLSX.Options.DocumentOptions.Tags & "||" & m_Pivot.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Pivot_XLSX_Encryption!!" & AES.AES_Encrypt(m_Pivot.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Pivot.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Gauge, like Chart, has no UsePreviewExport line. Its keys otherwise follow the same
        ' layout with the prefix "Gauge_".
        SW.Write("!!Gauge_Enabled!!" & m_Gauge.Enabled & vbCrLf)
        SW.Write("!!Gauge_FileName!!" & m_Gauge.FileName & vbCrLf)
        SW.Write("!!Gauge_ExportLocation!!" & m_Gauge.ExportLocation & vbCrLf)
        SW.Write("!!Gauge_AddDateAfter!!" & m_Gauge.AddDateAfter & vbCrLf)
        SW.Write("!!Gauge_AddDateBefore!!" & m_Gauge.AddDateBefore & vbCrLf)
        SW.Write("!!Gauge_DateValue!!" & m_Gauge.DateValue & vbCrLf)
        SW.Write("!!Gauge_DateFormat!!" & m_Gauge.DateFormat & vbCrLf)

        SW.Write("!!Gauge_CSV!!" & m_Gauge.CSV.Enabled & "||" & m_Gauge.CSV.Options.QuoteStringsWithSeparators & "||" & m_Gauge.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_Gauge.CSV.Options.SkipEmptyColumns & "||" & m_Gauge.CSV.Options.SkipEmptyRows & "||" & m_Gauge.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!Gauge_DOCX!!" & m_Gauge.DOCX.Enabled & "||" & m_Gauge.DOCX.Options.AllowFloatingPictures & "||" & m_Gauge.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_Gauge.DOCX.Options.ExportMode & "||" & m_Gauge.DOCX.Options.ExportPageBreaks & "||" & m_Gauge.DOCX.Options.ExportWatermarks & "||" & m_Gauge.DOCX.Options.KeepRowHeight & "||" & m_Gauge.DOCX.Options.PageRange & "||" & m_Gauge.DOCX.Options.RasterizationResolution & "||" & m_Gauge.DOCX.Options.RasterizeImages & "||" & m_Gauge.DOCX.Options.TableLayout & vbCrLf)
        SW.Write("!!Gauge_DOCX_Document!!" & m_Gauge.DOCX.Options.DocumentOptions.Author & "||" & m_Gauge.DOCX.Options.DocumentOptions.Category & "||" & m_Gauge.DOCX.Options.DocumentOptions.Comments & "||" & m_Gauge.DOCX.Options.DocumentOptions.Keywords & "||" & m_Gauge.DOCX.Options.DocumentOptions.Subject & "||" & m_Gauge.DOCX.Options.DocumentOptions.Title & vbCrLf)

        SW.Write("!!Gauge_HTML!!" & m_Gauge.HTML.Enabled & "||" & m_Gauge.HTML.Options.AllowURLsWithJSContent & "||" & m_Gauge.HTML.Options.CharacterSet & "||" & m_Gauge.HTML.Options.EmbedImagesInHTML & "||" & m_Gauge.HTML.Options.ExportMode & "||" & m_Gauge.HTML.Options.ExportWatermarks & "||" & m_Gauge.HTML.Options.InlineCss & "||" & m_Gauge.HTML.Options.PageBorderColor.Name & "||" & m_Gauge.HTML.Options.PageBorderWidth & "||" & m_Gauge.HTML.Options.PageRange & "||" & m_Gauge.HTML.Options.RasterizationResolution & "||" & m_Gauge.HTML.Options.RemoveSecondarySymbols & "||" & m_Gauge.HTML.Options.TableLayout & "||" & m_Gauge.HTML.Options.Title & "||" & m_Gauge.HTML.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Gauge_Image!!" & m_Gauge.Image.Enabled & "||" & m_Gauge.Image.Options.ExportMode & "||" & m_Gauge.Image.Options.Format.ToString & "||" & m_Gauge.Image.Options.PageBorderColor.Name & "||" & m_Gauge.Image.Options.PageBorderWidth & "||" & m_Gauge.Image.Options.PageRange & "||" & m_Gauge.Image.Options.Resolution & "||" & m_Gauge.Image.Options.RetainBackgroundTransparency & "||" & m_Gauge.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!Gauge_MHT!!" & m_Gauge.MHT.Enabled & "||" & m_Gauge.MHT.Options.AllowURLsWithJSContent & "||" & m_Gauge.MHT.Options.CharacterSet & "||" & m_Gauge.MHT.Options.ExportMode & "||" & m_Gauge.MHT.Options.ExportWatermarks & "||" & m_Gauge.MHT.Options.InlineCss & "||" & m_Gauge.MHT.Options.PageBorderColor.Name & "||" & m_Gauge.MHT.Options.PageBorderWidth & "||" & m_Gauge.MHT.Options.PageRange & "||" & m_Gauge.MHT.Options.RasterizationResolution & "||" & m_Gauge.MHT.Options.RemoveSecondarySymbols & "||" & m_Gauge.MHT.Options.TableLayout & "||" & m_Gauge.MHT.Options.Title & "||" & m_Gauge.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Gauge_PDF!!" & m_Gauge.PDF.Enabled & "||" & m_Gauge.PDF.Options.AdditionalMetadata & "||" & m_Gauge.PDF.Options.ConvertImagesToJpeg & "||" & m_Gauge.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_Gauge.PDF.Options.ImageQuality & "||" & m_Gauge.PDF.Options.NeverEmbeddedFonts & "||" & m_Gauge.PDF.Options.PageRange & "||" & m_Gauge.PDF.Options.PdfACompatibility & "||" & m_Gauge.PDF.Options.RasterizationResolution & "||" & m_Gauge.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Gauge_PDF_Document!!" & m_Gauge.PDF.Options.DocumentOptions.Application & "||" & m_Gauge.PDF.Options.DocumentOptions.Author & "||" & m_Gauge.PDF.Options.DocumentOptions.Keywords & "||" & m_Gauge.PDF.Options.DocumentOptions.Producer & "||" & m_Gauge.PDF.Options.DocumentOptions.Subject & "||" & m_Gauge.PDF.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Gauge_PDF_PasswordSecurity!!" & m_Gauge.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_Gauge.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_Gauge.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        SW.Write("!!Gauge_PDF_PasswordSecurityPermissions!!" & m_Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!Gauge_RTF!!" & m_Gauge.RTF.Enabled & "||" & m_Gauge.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_Gauge.RTF.Options.ExportMode & "||" & m_Gauge.RTF.Options.ExportPageBreaks & "||" & m_Gauge.RTF.Options.ExportWatermarks & "||" & m_Gauge.RTF.Options.KeepRowHeight & "||" & m_Gauge.RTF.Options.PageRange & "||" & m_Gauge.RTF.Options.RasterizationResolution & vbCrLf)

        SW.Write("!!Gauge_Text!!" & m_Gauge.Text.Enabled & "||" & m_Gauge.Text.Options.Encoding.EncodingName & "||" & m_Gauge.Text.Options.QuoteStringsWithSeparators & "||" & m_Gauge.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_Gauge.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!Gauge_XLS!!" & m_Gauge.XLS.Enabled & "||" & m_Gauge.XLS.Options.ExportHyperlinks & "||" & m_Gauge.XLS.Options.ExportMode & "||" & m_Gauge.XLS.Options.FitToPrintedPageHeight & "||" & m_Gauge.XLS.Options.FitToPrintedPageWidth & "||" & m_Gauge.XLS.Options.IgnoreErrors & "||" & m_Gauge.XLS.Options.PageRange & "||" & m_Gauge.XLS.Options.RasterizationResolution & "||" & m_Gauge.XLS.Options.RasterizeImages & "||" & m_Gauge.XLS.Options.RawDataMode & "||" & m_Gauge.XLS.Options.RightToLeftDocument & "||" & m_Gauge.XLS.Options.SheetName & "||" & m_Gauge.XLS.Options.ShowGridLines & "||" & m_Gauge.XLS.Options.Suppress256ColumnsWarning & "||" & m_Gauge.XLS.Options.Suppress65536RowsWarning & "||" & m_Gauge.XLS.Options.TextExportMode & "||" & m_Gauge.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Gauge_XLS_Document!!" & m_Gauge.XLS.Options.DocumentOptions.Application & "||" & m_Gauge.XLS.Options.DocumentOptions.Author & "||" & m_Gauge.XLS.Options.DocumentOptions.Category & "||" & m_Gauge.XLS.Options.DocumentOptions.Comments & "||" & m_Gauge.XLS.Options.DocumentOptions.Company & "||" & m_Gauge.XLS.Options.DocumentOptions.Subject & "||" & m_Gauge.XLS.Options.DocumentOptions.Tags & "||" & m_Gauge.XLS.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Gauge_XLS_Encryption!!" & AES.AES_Encrypt(m_Gauge.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Gauge.XLS.Options.EncryptionOptions.Type & vbCrLf)

        SW.Write("!!Gauge_XLSX!!" & m_Gauge.XLSX.Enabled & "||" & m_Gauge.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_Gauge.XLSX.Options.AllowCellMerge & "||" & m_Gauge.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_Gauge.XLSX.Options.AllowConditionalFormatting & "||" & m_Gauge.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_Gauge.XLSX.Options.AllowFixedColumns & "||" & m_Gauge.XLSX.Options.AllowGrouping & "||" & m_Gauge.XLSX.Options.AllowHyperLinks & "||" & m_Gauge.XLSX.Options.AllowLookupValues & "||" & m_Gauge.XLSX.Options.AllowSortingAndFiltering & "||" & m_Gauge.XLSX.Options.AllowSparklines & "||" & m_Gauge.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_Gauge.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_Gauge.XLSX.Options.BandedLayoutMode & "||" & m_Gauge.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_Gauge.XLSX.Options.ExportHyperlinks & "||" & m_Gauge.XLSX.Options.ExportMode & "||" & m_Gauge.XLSX.Options.ExportType & "||" & m_Gauge.XLSX.Options.FitToPrintedPageHeight & "||" & m_Gauge.XLSX.Options.FitToPrintedPageWidth & "||" & m_Gauge.XLSX.Options.GroupState & "||" & m_Gauge.XLSX.Options.IgnoreErrors & "||" & m_Gauge.XLSX.Options.LayoutMode & "||" & m_Gauge.XLSX.Options.PageRange & "||" & m_Gauge.XLSX.Options.RasterizationResolution & "||" & m_Gauge.XLSX.Options.RasterizeImages & "||" & m_Gauge.XLSX.Options.RawDataMode & "||" & m_Gauge.XLSX.Options.RightToLeftDocument & "||" & m_Gauge.XLSX.Options.SheetName & "||" & m_Gauge.XLSX.Options.ShowBandHeaders & "||" & m_Gauge.XLSX.Options.ShowColumnHeaders & "||" & m_Gauge.XLSX.Options.ShowGridLines & "||" & m_Gauge.XLSX.Options.ShowGroupSummaries & "||" & m_Gauge.XLSX.Options.ShowPageTitle & "||" & m_Gauge.XLSX.Options.ShowTotalSummaries & "||" & m_Gauge.XLSX.Options.SummaryCountBlankCells & "||" & m_Gauge.XLSX.Options.SuppressEmptyStrings & "||" & m_Gauge.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_Gauge.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_Gauge.XLSX.Options.SuppressMaxRowsWarning & "||" & m_Gauge.XLSX.Options.TextExportMode & "||" & m_Gauge.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Gauge_XLSX_Document!!" & m_Gauge.XLSX.Options.DocumentOptions.Application & "||" & m_Gauge.XLSX.Options.DocumentOptions.Author & "||" & m_Gauge.XLSX.Options.DocumentOptions.Category & "||" & m_Gauge.XLSX.Options.DocumentOptions.Comments & "||" & m_Gauge.XLSX.Options.DocumentOptions.Company & "||" & m_Gauge.XLSX.Options.DocumentOptions.Subject & "||" & m_Gauge.XLSX.Options.DocumentOptions.Tags & "||" & m_Gauge.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Gauge_XLSX_Encryption!!" & AES.AES_Encrypt(m_Gauge.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Gauge.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Chart uses the Gauge layout with the prefix "Chart_" and is the last output section in
        ' the block.
        SW.Write("!!Chart_Enabled!!" & m_Chart.Enabled & vbCrLf)
        SW.Write("!!Chart_FileName!!" & m_Chart.FileName & vbCrLf)
        SW.Write("!!Chart_ExportLocation!!" & m_Chart.ExportLocation & vbCrLf)
        SW.Write("!!Chart_AddDateAfter!!" & m_Chart.AddDateAfter & vbCrLf)
        SW.Write("!!Chart_AddDateBefore!!" & m_Chart.AddDateBefore & vbCrLf)
        SW.Write("!!Chart_DateValue!!" & m_Chart.DateValue & vbCrLf)
        SW.Write("!!Chart_DateFormat!!" & m_Chart.DateFormat & vbCrLf)

        SW.Write("!!Chart_CSV!!" & m_Chart.CSV.Enabled & "||" & m_Chart.CSV.Options.QuoteStringsWithSeparators & "||" & m_Chart.CSV.Options.Separator.Replace("|", "PIPE") & "||" & m_Chart.CSV.Options.SkipEmptyColumns & "||" & m_Chart.CSV.Options.SkipEmptyRows & "||" & m_Chart.CSV.Options.TextExportMode & vbCrLf)
        SW.Write("!!Chart_DOCX!!" & m_Chart.DOCX.Enabled & "||" & m_Chart.DOCX.Options.AllowFloatingPictures & "||" & m_Chart.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & m_Chart.DOCX.Options.ExportMode & "||" & m_Chart.DOCX.Options.ExportPageBreaks & "||" & m_Chart.DOCX.Options.ExportWatermarks & "||" & m_Chart.DOCX.Options.KeepRowHeight & "||" & m_Chart.DOCX.Options.PageRange & "||" & m_Chart.DOCX.Options.RasterizationResolution & "||" & m_Chart.DOCX.Options.RasterizeImages & "||" & m_Chart.DOCX.Options.TableLayout & vbCrLf)
        SW.Write("!!Chart_DOCX_Document!!" & m_Chart.DOCX.Options.DocumentOptions.Author & "||" & m_Chart.DOCX.Options.DocumentOptions.Category & "||" & m_Chart.DOCX.Options.DocumentOptions.Comments & "||" & m_Chart.DOCX.Options.DocumentOptions.Keywords & "||" & m_Chart.DOCX.Options.DocumentOptions.Subject & "||" & m_Chart.DOCX.Options.DocumentOptions.Title & vbCrLf)

        SW.Write("!!Chart_HTML!!" & m_Chart.HTML.Enabled & "||" & m_Chart.HTML.Options.AllowURLsWithJSContent & "||" & m_Chart.HTML.Options.CharacterSet & "||" & m_Chart.HTML.Options.EmbedImagesInHTML & "||" & m_Chart.HTML.Options.ExportMode & "||" & m_Chart.HTML.Options.ExportWatermarks & "||" & m_Chart.HTML.Options.InlineCss & "||" & m_Chart.HTML.Options.PageBorderColor.Name & "||" & m_Chart.HTML.Options.PageBorderWidth & "||" & m_Chart.HTML.Options.PageRange & "||" & m_Chart.HTML.Options.RasterizationResolution & "||" & m_Chart.HTML.Options.RemoveSecondarySymbols & "||" & m_Chart.HTML.Options.TableLayout & "||" & m_Chart.HTML.Options.Title & "||" & m_Chart.HTML.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Chart_Image!!" & m_Chart.Image.Enabled & "||" & m_Chart.Image.Options.ExportMode & "||" & m_Chart.Image.Options.Format.ToString & "||" & m_Chart.Image.Options.PageBorderColor.Name & "||" & m_Chart.Image.Options.PageBorderWidth & "||" & m_Chart.Image.Options.PageRange & "||" & m_Chart.Image.Options.Resolution & "||" & m_Chart.Image.Options.RetainBackgroundTransparency & "||" & m_Chart.Image.Options.TextRenderingMode & vbCrLf)

        SW.Write("!!Chart_MHT!!" & m_Chart.MHT.Enabled & "||" & m_Chart.MHT.Options.AllowURLsWithJSContent & "||" & m_Chart.MHT.Options.CharacterSet & "||" & m_Chart.MHT.Options.ExportMode & "||" & m_Chart.MHT.Options.ExportWatermarks & "||" & m_Chart.MHT.Options.InlineCss & "||" & m_Chart.MHT.Options.PageBorderColor.Name & "||" & m_Chart.MHT.Options.PageBorderWidth & "||" & m_Chart.MHT.Options.PageRange & "||" & m_Chart.MHT.Options.RasterizationResolution & "||" & m_Chart.MHT.Options.RemoveSecondarySymbols & "||" & m_Chart.MHT.Options.TableLayout & "||" & m_Chart.MHT.Options.Title & "||" & m_Chart.MHT.Options.UseHRefHyperlinks & vbCrLf)

        SW.Write("!!Chart_PDF!!" & m_Chart.PDF.Enabled & "||" & m_Chart.PDF.Options.AdditionalMetadata & "||" & m_Chart.PDF.Options.ConvertImagesToJpeg & "||" & m_Chart.PDF.Options.ExportEditingFieldsToAcroForms & "||" & m_Chart.PDF.Options.ImageQuality & "||" & m_Chart.PDF.Options.NeverEmbeddedFonts & "||" & m_Chart.PDF.Options.PageRange & "||" & m_Chart.PDF.Options.PdfACompatibility & "||" & m_Chart.PDF.Options.RasterizationResolution & "||" & m_Chart.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Chart_PDF_Document!!" & m_Chart.PDF.Options.DocumentOptions.Application & "||" & m_Chart.PDF.Options.DocumentOptions.Author & "||" & m_Chart.PDF.Options.DocumentOptions.Keywords & "||" & m_Chart.PDF.Options.DocumentOptions.Producer & "||" & m_Chart.PDF.Options.DocumentOptions.Subject & "||" & m_Chart.PDF.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Chart_PDF_PasswordSecurity!!" & m_Chart.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(m_Chart.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(m_Chart.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        SW.Write("!!Chart_PDF_PasswordSecurityPermissions!!" & m_Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & m_Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & m_Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & m_Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        SW.Write("!!Chart_RTF!!" & m_Chart.RTF.Enabled & "||" & m_Chart.RTF.Options.EmptyFirstPageHeaderFooter & "||" & m_Chart.RTF.Options.ExportMode & "||" & m_Chart.RTF.Options.ExportPageBreaks & "||" & m_Chart.RTF.Options.ExportWatermarks & "||" & m_Chart.RTF.Options.KeepRowHeight & "||" & m_Chart.RTF.Options.PageRange & "||" & m_Chart.RTF.Options.RasterizationResolution & vbCrLf)

        SW.Write("!!Chart_Text!!" & m_Chart.Text.Enabled & "||" & m_Chart.Text.Options.Encoding.EncodingName & "||" & m_Chart.Text.Options.QuoteStringsWithSeparators & "||" & m_Chart.Text.Options.Separator.Replace("|", "PIPE") & "||" & m_Chart.Text.Options.TextExportMode & vbCrLf)

        SW.Write("!!Chart_XLS!!" & m_Chart.XLS.Enabled & "||" & m_Chart.XLS.Options.ExportHyperlinks & "||" & m_Chart.XLS.Options.ExportMode & "||" & m_Chart.XLS.Options.FitToPrintedPageHeight & "||" & m_Chart.XLS.Options.FitToPrintedPageWidth & "||" & m_Chart.XLS.Options.IgnoreErrors & "||" & m_Chart.XLS.Options.PageRange & "||" & m_Chart.XLS.Options.RasterizationResolution & "||" & m_Chart.XLS.Options.RasterizeImages & "||" & m_Chart.XLS.Options.RawDataMode & "||" & m_Chart.XLS.Options.RightToLeftDocument & "||" & m_Chart.XLS.Options.SheetName & "||" & m_Chart.XLS.Options.ShowGridLines & "||" & m_Chart.XLS.Options.Suppress256ColumnsWarning & "||" & m_Chart.XLS.Options.Suppress65536RowsWarning & "||" & m_Chart.XLS.Options.TextExportMode & "||" & m_Chart.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Chart_XLS_Document!!" & m_Chart.XLS.Options.DocumentOptions.Application & "||" & m_Chart.XLS.Options.DocumentOptions.Author & "||" & m_Chart.XLS.Options.DocumentOptions.Category & "||" & m_Chart.XLS.Options.DocumentOptions.Comments & "||" & m_Chart.XLS.Options.DocumentOptions.Company & "||" & m_Chart.XLS.Options.DocumentOptions.Subject & "||" & m_Chart.XLS.Options.DocumentOptions.Tags & "||" & m_Chart.XLS.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Chart_XLS_Encryption!!" & AES.AES_Encrypt(m_Chart.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Chart.XLS.Options.EncryptionOptions.Type & vbCrLf)

        SW.Write("!!Chart_XLSX!!" & m_Chart.XLSX.Enabled & "||" & m_Chart.XLSX.Options.AllowBandHeaderCellMerge & "||" & m_Chart.XLSX.Options.AllowCellMerge & "||" & m_Chart.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & m_Chart.XLSX.Options.AllowConditionalFormatting & "||" & m_Chart.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & m_Chart.XLSX.Options.AllowFixedColumns & "||" & m_Chart.XLSX.Options.AllowGrouping & "||" & m_Chart.XLSX.Options.AllowHyperLinks & "||" & m_Chart.XLSX.Options.AllowLookupValues & "||" & m_Chart.XLSX.Options.AllowSortingAndFiltering & "||" & m_Chart.XLSX.Options.AllowSparklines & "||" & m_Chart.XLSX.Options.ApplyFormattingToEntireColumn & "||" & m_Chart.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & m_Chart.XLSX.Options.BandedLayoutMode & "||" & m_Chart.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & m_Chart.XLSX.Options.ExportHyperlinks & "||" & m_Chart.XLSX.Options.ExportMode & "||" & m_Chart.XLSX.Options.ExportType & "||" & m_Chart.XLSX.Options.FitToPrintedPageHeight & "||" & m_Chart.XLSX.Options.FitToPrintedPageWidth & "||" & m_Chart.XLSX.Options.GroupState & "||" & m_Chart.XLSX.Options.IgnoreErrors & "||" & m_Chart.XLSX.Options.LayoutMode & "||" & m_Chart.XLSX.Options.PageRange & "||" & m_Chart.XLSX.Options.RasterizationResolution & "||" & m_Chart.XLSX.Options.RasterizeImages & "||" & m_Chart.XLSX.Options.RawDataMode & "||" & m_Chart.XLSX.Options.RightToLeftDocument & "||" & m_Chart.XLSX.Options.SheetName & "||" & m_Chart.XLSX.Options.ShowBandHeaders & "||" & m_Chart.XLSX.Options.ShowColumnHeaders & "||" & m_Chart.XLSX.Options.ShowGridLines & "||" & m_Chart.XLSX.Options.ShowGroupSummaries & "||" & m_Chart.XLSX.Options.ShowPageTitle & "||" & m_Chart.XLSX.Options.ShowTotalSummaries & "||" & m_Chart.XLSX.Options.SummaryCountBlankCells & "||" & m_Chart.XLSX.Options.SuppressEmptyStrings & "||" & m_Chart.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & m_Chart.XLSX.Options.SuppressMaxColumnsWarning & "||" & m_Chart.XLSX.Options.SuppressMaxRowsWarning & "||" & m_Chart.XLSX.Options.TextExportMode & "||" & m_Chart.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Chart_XLSX_Document!!" & m_Chart.XLSX.Options.DocumentOptions.Application & "||" & m_Chart.XLSX.Options.DocumentOptions.Author & "||" & m_Chart.XLSX.Options.DocumentOptions.Category & "||" & m_Chart.XLSX.Options.DocumentOptions.Comments & "||" & m_Chart.XLSX.Options.DocumentOptions.Company & "||" & m_Chart.XLSX.Options.DocumentOptions.Subject & "||" & m_Chart.XLSX.Options.DocumentOptions.Tags & "||" & m_Chart.XLSX.Options.DocumentOptions.Title & vbCrLf)
        SW.Write("!!Chart_XLSX_Encryption!!" & AES.AES_Encrypt(m_Chart.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & m_Chart.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Closes the block opened by the start marker. Anything written after this line belongs
        ' outside the job.
        SW.Write("!!EndSchedulerExecution!!" & vbCrLf)

        ' Close flushes the writer's buffer and releases the file. Until it runs, some of the
        ' lines may still be held only in memory.
        SW.Close()
    End Sub

#End Region

End Class
