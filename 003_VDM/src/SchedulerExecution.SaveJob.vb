' Serializes one scheduler job's settings into a flat text block appended to a file, one setting
' per line in the form "!!Key!!value". Save is the only method here and runs top to bottom through
' a single StreamWriter, SW. It writes the job, mail and post-process settings first, then a
' nested settings object that writes through the same writer, then the data-storage lines, one
' line per view parameter, and the combined export. It finishes with six output sections that
' repeat the same per-format lines under different key prefixes. Multi-valued lines use "||"
' between fields and parameter lines use "!!", so the order of the concatenated values is what a
' reader depends on. Close runs in a Finally block, so the file is released even when a write
' throws.
Imports System.IO

Partial Public Class SchedulerExecution

#Region "Save"

    ''' <summary>
    ''' Appends one scheduled job to FileName as a block of "!!Key!!value" lines. Format lines join
    ''' several option values with "||". Nothing here removes an existing block, so saving the same
    ''' job twice leaves two blocks. Replace is called on MailBody, CommandText,
    ''' PowerShellText and the multi-line parameter texts, so none of them may be Nothing when
    ''' Save runs.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        ' The second argument True opens the file for appending and creates it if it does not
        ' exist. Earlier content is kept, so several job blocks can share one file. The writer
        ' uses the default UTF-8 encoding.
        Dim SW As New StreamWriter(FileName, True)
        ' The Try starts only after the writer exists, so if the StreamWriter constructor fails
        ' (for example on a missing directory) there is nothing to close. An exception from any
        ' later step, such as a Nothing text reaching Replace, still runs the Finally. The lines
        ' already written stay in the file as a block with a start marker but no end marker.
        Try

        ' The start marker and the end marker at the bottom mark off this job from any other
        ' blocks appended to the same file. A reader can use them to find where each job begins
        ' and ends.
        SW.Write("!!StartSchedulerExecution!!" & vbCrLf)

        ' Visual Basic's & turns Boolean members into "True" or "False". Enum-typed values joined
        ' with & become their underlying number, not the member name. Renumbering such an enum
        ' changes the meaning of a saved line.
        SW.Write("!!Enabled!!" & _Enabled & vbCrLf)
        ' Every record in this method is written with Write and an explicit vbCrLf rather than
        ' WriteLine, so each line written here ends in CR LF whatever the writer's NewLine
        ' setting. View goes through the same & conversion as the flags around it and is not
        ' escaped.
        SW.Write("!!View!!" & View & vbCrLf)
        ' JobName is free text written without any replacement. A name such as "Daily!!Sales"
        ' produces "!!JobName!!Daily!!Sales", and a split on "!!" gives "", "JobName", "Daily",
        ' "Sales". The reader then sees one more piece than the key pattern implies.
        SW.Write("!!JobName!!" & JobName & vbCrLf)
        ' NoDataNoExport is read through a member without an underscore, while its neighbours
        ' _Enabled and _SeparateSession are read from underscore-prefixed members. The file
        ' records whatever each of those members holds at the moment Save runs.
        SW.Write("!!NoDataNoExport!!" & NoDataNoExport & vbCrLf)
        ' This line is written whether or not the job is enabled. The only branch in Save that
        ' leaves something out is the skip for parameters that are Nothing.
        SW.Write("!!SeparateSession!!" & _SeparateSession & vbCrLf)

        ' The attachment options are stored even when EmailAttachments is False. Their profile and
        ' flags therefore stay in the file while attachments are switched off.
        SW.Write("!!EmailAttachments!!" & EmailAttachments & vbCrLf)
        ' AIAnalysis, IncludeInJobEmail and EmbedFR are independent values. Save writes them side
        ' by side without checking one against another.
        SW.Write("!!AIAnalysis!!" & AIAnalysis & vbCrLf)
        SW.Write("!!IncludeInJobEmail!!" & IncludeInJobEmail & vbCrLf)
        SW.Write("!!EmbedFR!!" & EmbedFR & vbCrLf)
        ' Joining Nothing with & gives an empty string, so an unset profile name writes
        ' "!!EmailAttachmentsProfile!!" with nothing after the second marker. This does not fail,
        ' unlike the Replace calls further down.
        SW.Write("!!EmailAttachmentsProfile!!" & EmailAttachmentsProfile & vbCrLf)

        ' Success and failure notices each pair an on/off flag with a profile name, always in the
        ' order success first, then failure.
        SW.Write("!!EmailOnSuccess!!" & EmailOnSuccess & vbCrLf)
        ' Only the profile name is written. The settings that profile stands for are not copied
        ' into the block, so the name has to resolve to something when the job is read back.
        SW.Write("!!SuccessEmailProfile!!" & SuccessEmailProfile & vbCrLf)
        SW.Write("!!EmailOnFailure!!" & EmailOnFailure & vbCrLf)
        ' A job with both notices off still stores both profile names, because no line here
        ' depends on the EmailOnSuccess or EmailOnFailure flags.
        SW.Write("!!FailureEmailProfile!!" & FailureEmailProfile & vbCrLf)

        ' AttachFile is only converted with & and written. It is not tested here, and it sits
        ' between the notice settings and the recipient lines.
        SW.Write("!!AttachFile!!" & AttachFile & vbCrLf)
        ' Key names do not have to match member names: EmailTo is stored under "MailTo" and
        ' EmailCC under "MailCC". The key text identifies the line in the file, so renaming a
        ' member does not change the file, but changing a key string does.
        SW.Write("!!MailTo!!" & EmailTo & vbCrLf)
        ' EmailCC is stored under "MailCC" right after "MailTo". A list of addresses is stored
        ' exactly as the single string the member holds, so whatever separator was typed between
        ' addresses is kept as is.
        SW.Write("!!MailCC!!" & EmailCC & vbCrLf)
        ' MailSubject is not passed through Replace. Unlike MailBody, a Nothing subject is written
        ' as an empty value, and a CRLF inside the subject ends the record at that point.
        SW.Write("!!MailSubject!!" & MailSubject & vbCrLf)
        ' Records end with vbCrLf, so a CRLF inside the mail body would end the record early. Each
        ' CRLF pair is written as "<br///>" instead. Only the two-character pair is replaced; a
        ' lone CR or LF goes through unchanged.
        SW.Write("!!MailBody!!" & MailBody.Replace(vbCrLf, "<br///>") & vbCrLf)

        ' The two post-process switches are written before the texts they govern. Both texts are
        ' saved whether or not their switch is on.
        SW.Write("!!EnableCommandPostProcess!!" & EnableCommandPostProcess & vbCrLf)
        SW.Write("!!EnablePowerShellPostProcess!!" & EnablePowerShellPostProcess & vbCrLf)
        ' Command and PowerShell text use the same "<br///>" token as the mail body, so all three
        ' are restored with the same replacement.
        SW.Write("!!CommandText!!" & CommandText.Replace(vbCrLf, "<br///>") & vbCrLf)
        ' A PowerShellText of "Get-Date" & vbCrLf & "exit" is stored as "Get-Date<br///>exit" on
        ' one record line. Text that already contains the literal "<br///>" reads back as a line
        ' break, because the token is not escaped itself.
        SW.Write("!!PowerShellText!!" & PowerShellText.Replace(vbCrLf, "<br///>") & vbCrLf)

        ' The connection is stored by its profile name only, as plain text read from the
        ' underscore-prefixed member.
        SW.Write("!!ConnectionProfileName!!" & _ConnectionProfileName & vbCrLf)

        ' Insights is read through the Me.Insights property rather than a backing field, so what
        ' gets stored is whatever that getter returns.
        SW.Write("!!Insights!!" & Me.Insights & vbCrLf)
        ' The three Insights settings after the Insights line are read from underscore-prefixed
        ' members, in the order date label, data duration, data location. A reader matching by key
        ' does not depend on that order, but one reading lines in sequence does.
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
        ' _DataWarehouseDetails is the on/off line for the details group. The three lines after it
        ' are written even when it is False, so empty connection or table names can sit beside a
        ' False switch.
        SW.Write("!!DataWarehouseDetails!!" & _DataWarehouseDetails & vbCrLf)
        SW.Write("!!DataWarehouseDetailsAppend!!" & _DataWarehouseDetailsAppend & vbCrLf)
        SW.Write("!!DataWarehouseDetailsConnection!!" & _DataWarehouseDetailsConnection & vbCrLf)
        ' Connection and table names are written as plain text with no replacement. A CRLF in
        ' either ends the record early, as it would for JobName.
        SW.Write("!!DataWarehouseDetailsTable!!" & _DataWarehouseDetailsTable & vbCrLf)

        ' The summary group follows the details group line for line. The key names differ only in
        ' "Details" versus "Summary".
        SW.Write("!!DataWarehouseSummary!!" & _DataWarehouseSummary & vbCrLf)
        SW.Write("!!DataWarehouseSummaryAppend!!" & _DataWarehouseSummaryAppend & vbCrLf)
        SW.Write("!!DataWarehouseSummaryConnection!!" & _DataWarehouseSummaryConnection & vbCrLf)
        ' The summary table line ends the data-storage settings. Parameter lines come next, or, if
        ' none are written, the combined export.
        SW.Write("!!DataWarehouseSummaryTable!!" & _DataWarehouseSummaryTable & vbCrLf)

        ' Holds the value-list text of the current parameter only. It is rebuilt from scratch on
        ' each pass and concatenated into that parameter's line as its fifth field.
        Dim GetParamList As String

        ' The loop runs from 0 to Count - 1. An empty Parameters collection runs it zero times,
        ' and the block goes straight from the data-storage lines to the combined export.
        For i = 0 To Parameters.Count - 1
            ' Param is fetched once by index and used for every field of its line, so the
            ' collection is not read again while one parameter's line is built.
            Dim Param As ViewParameter = Parameters.Item(i)
            ' GetParamList is declared outside the loop, so it must be cleared for every
            ' parameter. Without this, one parameter's value list would run on into the next
            ' one's.
            GetParamList = ""
            ' Entries that are Nothing are skipped and no line is written for them. The file can
            ' therefore hold fewer Parameter lines than Parameters.Count, and a parameter's
            ' index in the collection is not recorded.
            If Not Param Is Nothing Then
                ' Each entry is written as "Value||Description", and entries are separated by ","
                ' with none after the last. Two entries (1, "One") and (2, "Two") give
                ' "1||One,2||Two". An empty ValueList leaves this field empty, so the line shows
                ' "!!!!" at that position.
                For y = 0 To Param.ValueList.Count - 1
                    ' Comparing y with the last index decides whether a comma follows. With three
                    ' entries y takes 0, 1 and 2, only y = 2 equals Count - 1, so commas follow
                    ' entries 0 and 1 only. With a single entry, y = 0 is both first and last, and
                    ' only this branch runs.
                    If y = Param.ValueList.Count - 1 Then
                        ' Value and Description are joined with &, so an entry whose Description
                        ' is Nothing is written as "1||" with an empty description after the
                        ' marker.
                        GetParamList = GetParamList & Param.ValueList.Item(y).Value & "||" & Param.ValueList.Item(y).Description
                    Else
                        ' Each entry before the last gains a trailing comma. A comma inside a
                        ' Value or Description is not escaped, so on reading it looks the same as
                        ' a boundary between entries.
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
        SW.Write("!!CombinedExport_Enabled!!" & CombinedExport.Enabled & vbCrLf)
        ' Only the combined export has a top-level ShowGridLines line. In the six output sections,
        ' grid lines are stored only inside their XLS and XLSX format lines.
        SW.Write("!!CombinedExport_ShowGridLines!!" & CombinedExport.ShowGridLines & vbCrLf)
        ' FileName and ExportLocation are stored as separate lines. Save does not combine the
        ' folder and the file name.
        SW.Write("!!CombinedExport_FileName!!" & CombinedExport.FileName & vbCrLf)
        SW.Write("!!CombinedExport_ExportLocation!!" & CombinedExport.ExportLocation & vbCrLf)
        ' AddDateAfter and AddDateBefore are separate flags. Nothing in Save stops both from being
        ' written as True at once.
        SW.Write("!!CombinedExport_AddDateAfter!!" & CombinedExport.AddDateAfter & vbCrLf)
        SW.Write("!!CombinedExport_AddDateBefore!!" & CombinedExport.AddDateBefore & vbCrLf)
        ' DateFormat is stored as text. Save does not check that it is a usable format string.
        SW.Write("!!CombinedExport_DateFormat!!" & CombinedExport.DateFormat & vbCrLf)

        ' Order starts as an empty string, so when CombinedExport.Order has no items the loop adds
        ' nothing and the key line is written with an empty value. This local Order is unrelated
        ' to Param.Order in the parameter lines.
        Dim Order As String = ""

        ' Joins the order items with "||" and adds none after the last. An order of "Details" then
        ' "Chart" gives "Details||Chart". An empty Order writes an empty value after the key.
        For i As Integer = 0 To CombinedExport.Order.Count - 1
            ' With items Details, Summary and Pivot, i runs 0, 1 and 2. Only i = 2 equals Count -
            ' 1, so the result is "Details||Summary||Pivot" with no trailing separator.
            If i = CombinedExport.Order.Count - 1 Then
                Order += CombinedExport.Order.Item(i)
            Else
                Order += CombinedExport.Order.Item(i) & "||"
            End If
        Next

        ' The order value uses the same "||" separator as the format lines. An item whose text
        ' contains "||" reads back as two items.
        SW.Write("!!CombinedExport_Order!!" & Order & vbCrLf)
        ' These combined-export flags come from CombinedExport and are separate from the Enabled
        ' lines of the Details, Summary, Pivot and Chart sections further down, which are read
        ' from other objects.
        SW.Write("!!CombinedExport_Details!!" & CombinedExport.Details & vbCrLf)
        SW.Write("!!CombinedExport_Summary!!" & CombinedExport.Summary & vbCrLf)
        SW.Write("!!CombinedExport_Pivot!!" & CombinedExport.Pivot & vbCrLf)
        SW.Write("!!CombinedExport_Chart!!" & CombinedExport.Chart & vbCrLf)

        ' Each output section begins with its naming and location lines. It then has one line per
        ' export format in the order CSV, DOCX, HTML, Image, MHT, PDF, RTF, Text, XLS, XLSX, each
        ' starting with that format's Enabled flag. The finished report has no UsePreviewExport
        ' line. It ends with Printer and EnablePrint, which no other section has.
        SW.Write("!!FinishedReport_Enabled!!" & FinishedReport.Enabled & vbCrLf)
        ' The finished report's naming lines follow its Enabled line directly. Unlike Details,
        ' Summary and Pivot, there is no preview-export line between them.
        SW.Write("!!FinishedReport_FileName!!" & FinishedReport.FileName & vbCrLf)
        SW.Write("!!FinishedReport_ExportLocation!!" & FinishedReport.ExportLocation & vbCrLf)
        ' The finished report keeps its own date flags, so its file name can be dated differently
        ' from the detail or summary exports.
        SW.Write("!!FinishedReport_AddDateAfter!!" & FinishedReport.AddDateAfter & vbCrLf)
        SW.Write("!!FinishedReport_AddDateBefore!!" & FinishedReport.AddDateBefore & vbCrLf)
        ' FinishedReport_DateValue sits between AddDateBefore and DateFormat. The same key suffix
        ' holds the same position in all six output sections.
        SW.Write("!!FinishedReport_DateValue!!" & FinishedReport.DateValue & vbCrLf)
        SW.Write("!!FinishedReport_DateFormat!!" & FinishedReport.DateFormat & vbCrLf)

        ' On the CSV line only the separator is escaped. A "|" separator is written as "PIPE"
        ' because the fields on this line are joined with "||". With Enabled True, quoting True
        ' and separator "|", the raw line would start "True||True|||..." and a split on "||" could
        ' not tell the separator from the joins. Escaped, it reads "True||True||PIPE||...", and
        ' the reader has to turn "PIPE" back into "|". After Enabled, the options on every format
        ' line are in alphabetical order of their names. Adding an option in its alphabetical
        ' place shifts every later position, so the reader must change with it.
        SW.Write("!!FinishedReport_CSV!!" & FinishedReport.CSV.Enabled & "||" & FinishedReport.CSV.Options.QuoteStringsWithSeparators & "||" & FinishedReport.CSV.Options.Separator.Replace("|", "PIPE") & "||" & FinishedReport.CSV.Options.SkipEmptyColumns & "||" & FinishedReport.CSV.Options.SkipEmptyRows & "||" & FinishedReport.CSV.Options.TextExportMode & vbCrLf)
        ' The DOCX line has 11 fields. Splitting on "||" puts Enabled at index 0, ExportMode at 3,
        ' PageRange at 7 and TableLayout at 10.
        SW.Write("!!FinishedReport_DOCX!!" & FinishedReport.DOCX.Enabled & "||" & FinishedReport.DOCX.Options.AllowFloatingPictures & "||" & FinishedReport.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & FinishedReport.DOCX.Options.ExportMode & "||" & FinishedReport.DOCX.Options.ExportPageBreaks & "||" & FinishedReport.DOCX.Options.ExportWatermarks & "||" & FinishedReport.DOCX.Options.KeepRowHeight & "||" & FinishedReport.DOCX.Options.PageRange & "||" & FinishedReport.DOCX.Options.RasterizationResolution & "||" & FinishedReport.DOCX.Options.RasterizeImages & "||" & FinishedReport.DOCX.Options.TableLayout & vbCrLf)
        ' Document-property fields differ by format. DOCX has Author, Category, Comments,
        ' Keywords, Subject and Title. PDF has Application, Author, Keywords, Producer, Subject
        ' and Title. XLS and XLSX have Application, Author, Category, Comments, Company, Subject,
        ' Tags and Title. All of them are free text joined with "||".
        SW.Write("!!FinishedReport_DOCX_Document!!" & FinishedReport.DOCX.Options.DocumentOptions.Author & "||" & FinishedReport.DOCX.Options.DocumentOptions.Category & "||" & FinishedReport.DOCX.Options.DocumentOptions.Comments & "||" & FinishedReport.DOCX.Options.DocumentOptions.Keywords & "||" & FinishedReport.DOCX.Options.DocumentOptions.Subject & "||" & FinishedReport.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' PageBorderColor is stored as Color.Name. That is a known color's name such as "Black",
        ' or eight hex ARGB digits for a color built from component values. The reader has to
        ' handle both forms.
        SW.Write("!!FinishedReport_HTML!!" & FinishedReport.HTML.Enabled & "||" & FinishedReport.HTML.Options.AllowURLsWithJSContent & "||" & FinishedReport.HTML.Options.CharacterSet & "||" & FinishedReport.HTML.Options.EmbedImagesInHTML & "||" & FinishedReport.HTML.Options.ExportMode & "||" & FinishedReport.HTML.Options.ExportWatermarks & "||" & FinishedReport.HTML.Options.InlineCss & "||" & FinishedReport.HTML.Options.PageBorderColor.Name & "||" & FinishedReport.HTML.Options.PageBorderWidth & "||" & FinishedReport.HTML.Options.PageRange & "||" & FinishedReport.HTML.Options.RasterizationResolution & "||" & FinishedReport.HTML.Options.RemoveSecondarySymbols & "||" & FinishedReport.HTML.Options.TableLayout & "||" & FinishedReport.HTML.Options.Title & "||" & FinishedReport.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Format is written through ToString, so the image format appears as its text form rather
        ' than through the & conversion used for every other value on these lines.
        SW.Write("!!FinishedReport_Image!!" & FinishedReport.Image.Enabled & "||" & FinishedReport.Image.Options.ExportMode & "||" & FinishedReport.Image.Options.Format.ToString & "||" & FinishedReport.Image.Options.PageBorderColor.Name & "||" & FinishedReport.Image.Options.PageBorderWidth & "||" & FinishedReport.Image.Options.PageRange & "||" & FinishedReport.Image.Options.Resolution & "||" & FinishedReport.Image.Options.RetainBackgroundTransparency & "||" & FinishedReport.Image.Options.TextRenderingMode & vbCrLf)

        ' MHT has the HTML fields minus EmbedImagesInHTML, giving 14 fields. From ExportMode on,
        ' every MHT index is one lower than its HTML counterpart: ExportMode is at 3 here and at 4
        ' on the HTML line.
        SW.Write("!!FinishedReport_MHT!!" & FinishedReport.MHT.Enabled & "||" & FinishedReport.MHT.Options.AllowURLsWithJSContent & "||" & FinishedReport.MHT.Options.CharacterSet & "||" & FinishedReport.MHT.Options.ExportMode & "||" & FinishedReport.MHT.Options.ExportWatermarks & "||" & FinishedReport.MHT.Options.InlineCss & "||" & FinishedReport.MHT.Options.PageBorderColor.Name & "||" & FinishedReport.MHT.Options.PageBorderWidth & "||" & FinishedReport.MHT.Options.PageRange & "||" & FinishedReport.MHT.Options.RasterizationResolution & "||" & FinishedReport.MHT.Options.RemoveSecondarySymbols & "||" & FinishedReport.MHT.Options.TableLayout & "||" & FinishedReport.MHT.Options.Title & "||" & FinishedReport.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' The PDF line has 10 fields: Enabled at index 0, PageRange at 6, PdfACompatibility at 7
        ' and ShowPrintDialogOnOpen at 9.
        SW.Write("!!FinishedReport_PDF!!" & FinishedReport.PDF.Enabled & "||" & FinishedReport.PDF.Options.AdditionalMetadata & "||" & FinishedReport.PDF.Options.ConvertImagesToJpeg & "||" & FinishedReport.PDF.Options.ExportEditingFieldsToAcroForms & "||" & FinishedReport.PDF.Options.ImageQuality & "||" & FinishedReport.PDF.Options.NeverEmbeddedFonts & "||" & FinishedReport.PDF.Options.PageRange & "||" & FinishedReport.PDF.Options.PdfACompatibility & "||" & FinishedReport.PDF.Options.RasterizationResolution & "||" & FinishedReport.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        ' Document lines have no Enabled field. Splitting this one gives six free-text values
        ' starting with Application at index 0, and a "||" inside any of them adds a field.
        SW.Write("!!FinishedReport_PDF_Document!!" & FinishedReport.PDF.Options.DocumentOptions.Application & "||" & FinishedReport.PDF.Options.DocumentOptions.Author & "||" & FinishedReport.PDF.Options.DocumentOptions.Keywords & "||" & FinishedReport.PDF.Options.DocumentOptions.Producer & "||" & FinishedReport.PDF.Options.DocumentOptions.Subject & "||" & FinishedReport.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' Each PDF password is passed through AES.AES_Encrypt together with
        ' Environment.MachineName and True, and the returned text is what is written. The field
        ' order is EncryptionLevel, open password, permissions password. Every PDF, XLS and XLSX
        ' password in every output section below goes through the same call with the same
        ' arguments.
        SW.Write("!!FinishedReport_PDF_PasswordSecurity!!" & FinishedReport.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(FinishedReport.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The permission flags are written in the order EnableScreenReaders, ChangingPermissions,
        ' EnableCopying, PrintingPermissions. They use their own key, apart from the password
        ' line.
        SW.Write("!!FinishedReport_PDF_PasswordSecurityPermissions!!" & FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & FinishedReport.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' RTF has the DOCX fields without AllowFloatingPictures, RasterizeImages and TableLayout,
        ' giving 8 fields. ExportMode is at index 2 here and at 3 on the DOCX line.
        SW.Write("!!FinishedReport_RTF!!" & FinishedReport.RTF.Enabled & "||" & FinishedReport.RTF.Options.EmptyFirstPageHeaderFooter & "||" & FinishedReport.RTF.Options.ExportMode & "||" & FinishedReport.RTF.Options.ExportPageBreaks & "||" & FinishedReport.RTF.Options.ExportWatermarks & "||" & FinishedReport.RTF.Options.KeepRowHeight & "||" & FinishedReport.RTF.Options.PageRange & "||" & FinishedReport.RTF.Options.RasterizationResolution & vbCrLf)

        ' The text export stores Encoding.EncodingName, which is the display name (for UTF-8,
        ' "Unicode (UTF-8)"), not the WebName or the code page. The reader must map that display
        ' name back to an Encoding. The separator gets the same "|" to "PIPE" replacement as the
        ' CSV line.
        SW.Write("!!FinishedReport_Text!!" & FinishedReport.Text.Enabled & "||" & FinishedReport.Text.Options.Encoding.EncodingName & "||" & FinishedReport.Text.Options.QuoteStringsWithSeparators & "||" & FinishedReport.Text.Options.Separator.Replace("|", "PIPE") & "||" & FinishedReport.Text.Options.TextExportMode & vbCrLf)

        ' The XLS line has 17 fields. SheetName, at index 11, is free text written without
        ' escaping, so a "||" inside a sheet name pushes ShowGridLines and every later value one
        ' place to the right.
        SW.Write("!!FinishedReport_XLS!!" & FinishedReport.XLS.Enabled & "||" & FinishedReport.XLS.Options.ExportHyperlinks & "||" & FinishedReport.XLS.Options.ExportMode & "||" & FinishedReport.XLS.Options.FitToPrintedPageHeight & "||" & FinishedReport.XLS.Options.FitToPrintedPageWidth & "||" & FinishedReport.XLS.Options.IgnoreErrors & "||" & FinishedReport.XLS.Options.PageRange & "||" & FinishedReport.XLS.Options.RasterizationResolution & "||" & FinishedReport.XLS.Options.RasterizeImages & "||" & FinishedReport.XLS.Options.RawDataMode & "||" & FinishedReport.XLS.Options.RightToLeftDocument & "||" & FinishedReport.XLS.Options.SheetName & "||" & FinishedReport.XLS.Options.ShowGridLines & "||" & FinishedReport.XLS.Options.Suppress256ColumnsWarning & "||" & FinishedReport.XLS.Options.Suppress65536RowsWarning & "||" & FinishedReport.XLS.Options.TextExportMode & "||" & FinishedReport.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        ' The XLS document line has 8 free-text fields, from Application at index 0 to Title at
        ' index 7.
        SW.Write("!!FinishedReport_XLS_Document!!" & FinishedReport.XLS.Options.DocumentOptions.Application & "||" & FinishedReport.XLS.Options.DocumentOptions.Author & "||" & FinishedReport.XLS.Options.DocumentOptions.Category & "||" & FinishedReport.XLS.Options.DocumentOptions.Comments & "||" & FinishedReport.XLS.Options.DocumentOptions.Company & "||" & FinishedReport.XLS.Options.DocumentOptions.Subject & "||" & FinishedReport.XLS.Options.DocumentOptions.Tags & "||" & FinishedReport.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' The XLS and XLSX encryption lines put the encrypted password first and the encryption
        ' Type second. This is the reverse of the PDF line, where the level comes before the
        ' passwords.
        SW.Write("!!FinishedReport_XLS_Encryption!!" & AES.AES_Encrypt(FinishedReport.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & FinishedReport.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' The XLSX line has 43 fields: Enabled followed by 42 options in alphabetical order,
        ' ending with TextExportMode and UnboundExpressionExportMode. It is the longest line in
        ' the block, so any miscount shifts every later value.
        SW.Write("!!FinishedReport_XLSX!!" & FinishedReport.XLSX.Enabled & "||" & FinishedReport.XLSX.Options.AllowBandHeaderCellMerge & "||" & FinishedReport.XLSX.Options.AllowCellMerge & "||" & FinishedReport.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & FinishedReport.XLSX.Options.AllowConditionalFormatting & "||" & FinishedReport.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & FinishedReport.XLSX.Options.AllowFixedColumns & "||" & FinishedReport.XLSX.Options.AllowGrouping & "||" & FinishedReport.XLSX.Options.AllowHyperLinks & "||" & FinishedReport.XLSX.Options.AllowLookupValues & "||" & FinishedReport.XLSX.Options.AllowSortingAndFiltering & "||" & FinishedReport.XLSX.Options.AllowSparklines & "||" & FinishedReport.XLSX.Options.ApplyFormattingToEntireColumn & "||" & FinishedReport.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & FinishedReport.XLSX.Options.BandedLayoutMode & "||" & FinishedReport.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & FinishedReport.XLSX.Options.ExportHyperlinks & "||" & FinishedReport.XLSX.Options.ExportMode & "||" & FinishedReport.XLSX.Options.ExportType & "||" & FinishedReport.XLSX.Options.FitToPrintedPageHeight & "||" & FinishedReport.XLSX.Options.FitToPrintedPageWidth & "||" & FinishedReport.XLSX.Options.GroupState & "||" & FinishedReport.XLSX.Options.IgnoreErrors & "||" & FinishedReport.XLSX.Options.LayoutMode & "||" & FinishedReport.XLSX.Options.PageRange & "||" & FinishedReport.XLSX.Options.RasterizationResolution & "||" & FinishedReport.XLSX.Options.RasterizeImages & "||" & FinishedReport.XLSX.Options.RawDataMode & "||" & FinishedReport.XLSX.Options.RightToLeftDocument & "||" & FinishedReport.XLSX.Options.SheetName & "||" & FinishedReport.XLSX.Options.ShowBandHeaders & "||" & FinishedReport.XLSX.Options.ShowColumnHeaders & "||" & FinishedReport.XLSX.Options.ShowGridLines & "||" & FinishedReport.XLSX.Options.ShowGroupSummaries & "||" & FinishedReport.XLSX.Options.ShowPageTitle & "||" & FinishedReport.XLSX.Options.ShowTotalSummaries & "||" & FinishedReport.XLSX.Options.SummaryCountBlankCells & "||" & FinishedReport.XLSX.Options.SuppressEmptyStrings & "||" & FinishedReport.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & FinishedReport.XLSX.Options.SuppressMaxColumnsWarning & "||" & FinishedReport.XLSX.Options.SuppressMaxRowsWarning & "||" & FinishedReport.XLSX.Options.TextExportMode & "||" & FinishedReport.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        ' The XLSX document line uses the same 8 fields in the same order as the XLS document
        ' line, so one parsing routine can serve both.
        SW.Write("!!FinishedReport_XLSX_Document!!" & FinishedReport.XLSX.Options.DocumentOptions.Application & "||" & FinishedReport.XLSX.Options.DocumentOptions.Author & "||" & FinishedReport.XLSX.Options.DocumentOptions.Category & "||" & FinishedReport.XLSX.Options.DocumentOptions.Comments & "||" & FinishedReport.XLSX.Options.DocumentOptions.Company & "||" & FinishedReport.XLSX.Options.DocumentOptions.Subject & "||" & FinishedReport.XLSX.Options.DocumentOptions.Tags & "||" & FinishedReport.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Like the XLS line, this has two fields: the text returned by AES.AES_Encrypt at index 0
        ' and the encryption Type at index 1.
        SW.Write("!!FinishedReport_XLSX_Encryption!!" & AES.AES_Encrypt(FinishedReport.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & FinishedReport.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The printer name and the print flag are stored only for the finished report. No other
        ' output section writes these keys.
        SW.Write("!!FinishedReport_Printer!!" & FinishedReport.Printer & vbCrLf)
        ' EnablePrint is the last finished-report line. Printer, written just before it, holds a
        ' name as plain text, and the Details section begins right after.
        SW.Write("!!FinishedReport_EnablePrint!!" & FinishedReport.EnablePrint & vbCrLf)

        ' Details, Summary and Pivot have a UsePreviewExport line right after Enabled; Gauge and
        ' Chart do not. Otherwise the format lines match the finished report's field for field. A
        ' change to one format's field list has to be repeated in all six sections: finished
        ' report, Details, Summary, Pivot, Gauge and Chart.
        SW.Write("!!Details_Enabled!!" & Details.Enabled & vbCrLf)
        ' The preview-export flag is written right after Details_Enabled and before the naming
        ' lines. A reader that handles the six sections alike has to allow for this extra key.
        SW.Write("!!Details_UsePreviewExport!!" & Details.UsePreviewExport & vbCrLf)
        ' The Details naming and date lines repeat the finished-report keys under the "Details_"
        ' prefix and are read from the Details object.
        SW.Write("!!Details_FileName!!" & Details.FileName & vbCrLf)
        SW.Write("!!Details_ExportLocation!!" & Details.ExportLocation & vbCrLf)
        SW.Write("!!Details_AddDateAfter!!" & Details.AddDateAfter & vbCrLf)
        SW.Write("!!Details_AddDateBefore!!" & Details.AddDateBefore & vbCrLf)
        ' Details_DateValue keeps the position between AddDateBefore and DateFormat that it has in
        ' every output section.
        SW.Write("!!Details_DateValue!!" & Details.DateValue & vbCrLf)
        SW.Write("!!Details_DateFormat!!" & Details.DateFormat & vbCrLf)

        ' Details_CSV has six fields with the separator at index 2. The "PIPE" replacement turns
        ' every "|" in the separator, so "||" is written as "PIPEPIPE". A separator that is
        ' literally the text "PIPE" is stored the same way as "|" and cannot be told apart on
        ' reading.
        SW.Write("!!Details_CSV!!" & Details.CSV.Enabled & "||" & Details.CSV.Options.QuoteStringsWithSeparators & "||" & Details.CSV.Options.Separator.Replace("|", "PIPE") & "||" & Details.CSV.Options.SkipEmptyColumns & "||" & Details.CSV.Options.SkipEmptyRows & "||" & Details.CSV.Options.TextExportMode & vbCrLf)
        ' Details_DOCX is written from Details.DOCX, field for field like the finished-report DOCX
        ' line, with 11 fields.
        SW.Write("!!Details_DOCX!!" & Details.DOCX.Enabled & "||" & Details.DOCX.Options.AllowFloatingPictures & "||" & Details.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & Details.DOCX.Options.ExportMode & "||" & Details.DOCX.Options.ExportPageBreaks & "||" & Details.DOCX.Options.ExportWatermarks & "||" & Details.DOCX.Options.KeepRowHeight & "||" & Details.DOCX.Options.PageRange & "||" & Details.DOCX.Options.RasterizationResolution & "||" & Details.DOCX.Options.RasterizeImages & "||" & Details.DOCX.Options.TableLayout & vbCrLf)
        ' The DOCX document line has six fields, Author at index 0 through Title at index 5, and
        ' no Enabled field.
        SW.Write("!!Details_DOCX_Document!!" & Details.DOCX.Options.DocumentOptions.Author & "||" & Details.DOCX.Options.DocumentOptions.Category & "||" & Details.DOCX.Options.DocumentOptions.Comments & "||" & Details.DOCX.Options.DocumentOptions.Keywords & "||" & Details.DOCX.Options.DocumentOptions.Subject & "||" & Details.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' Details_HTML has 15 fields. Title, at index 13, is free text without escaping, and
        ' PageBorderColor.Name is at index 7.
        SW.Write("!!Details_HTML!!" & Details.HTML.Enabled & "||" & Details.HTML.Options.AllowURLsWithJSContent & "||" & Details.HTML.Options.CharacterSet & "||" & Details.HTML.Options.EmbedImagesInHTML & "||" & Details.HTML.Options.ExportMode & "||" & Details.HTML.Options.ExportWatermarks & "||" & Details.HTML.Options.InlineCss & "||" & Details.HTML.Options.PageBorderColor.Name & "||" & Details.HTML.Options.PageBorderWidth & "||" & Details.HTML.Options.PageRange & "||" & Details.HTML.Options.RasterizationResolution & "||" & Details.HTML.Options.RemoveSecondarySymbols & "||" & Details.HTML.Options.TableLayout & "||" & Details.HTML.Options.Title & "||" & Details.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' In Details_Image, Format is at index 2 and is the only value on the line written through
        ' ToString. The other eight fields, from Enabled to TextRenderingMode, use the &
        ' conversion.
        SW.Write("!!Details_Image!!" & Details.Image.Enabled & "||" & Details.Image.Options.ExportMode & "||" & Details.Image.Options.Format.ToString & "||" & Details.Image.Options.PageBorderColor.Name & "||" & Details.Image.Options.PageBorderWidth & "||" & Details.Image.Options.PageRange & "||" & Details.Image.Options.Resolution & "||" & Details.Image.Options.RetainBackgroundTransparency & "||" & Details.Image.Options.TextRenderingMode & vbCrLf)

        ' Details_MHT has 14 fields, since it has no embedded-images flag. Its Title is at index
        ' 12, one lower than on the HTML line.
        SW.Write("!!Details_MHT!!" & Details.MHT.Enabled & "||" & Details.MHT.Options.AllowURLsWithJSContent & "||" & Details.MHT.Options.CharacterSet & "||" & Details.MHT.Options.ExportMode & "||" & Details.MHT.Options.ExportWatermarks & "||" & Details.MHT.Options.InlineCss & "||" & Details.MHT.Options.PageBorderColor.Name & "||" & Details.MHT.Options.PageBorderWidth & "||" & Details.MHT.Options.PageRange & "||" & Details.MHT.Options.RasterizationResolution & "||" & Details.MHT.Options.RemoveSecondarySymbols & "||" & Details.MHT.Options.TableLayout & "||" & Details.MHT.Options.Title & "||" & Details.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' Details_PDF has 10 fields. ImageQuality is at index 4, between
        ' ExportEditingFieldsToAcroForms and NeverEmbeddedFonts.
        SW.Write("!!Details_PDF!!" & Details.PDF.Enabled & "||" & Details.PDF.Options.AdditionalMetadata & "||" & Details.PDF.Options.ConvertImagesToJpeg & "||" & Details.PDF.Options.ExportEditingFieldsToAcroForms & "||" & Details.PDF.Options.ImageQuality & "||" & Details.PDF.Options.NeverEmbeddedFonts & "||" & Details.PDF.Options.PageRange & "||" & Details.PDF.Options.PdfACompatibility & "||" & Details.PDF.Options.RasterizationResolution & "||" & Details.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Details_PDF_Document!!" & Details.PDF.Options.DocumentOptions.Application & "||" & Details.PDF.Options.DocumentOptions.Author & "||" & Details.PDF.Options.DocumentOptions.Keywords & "||" & Details.PDF.Options.DocumentOptions.Producer & "||" & Details.PDF.Options.DocumentOptions.Subject & "||" & Details.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' Environment.MachineName is read each time Save runs, so this argument differs when the
        ' same job is saved on a computer with a different name.
        SW.Write("!!Details_PDF_PasswordSecurity!!" & Details.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(Details.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(Details.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The permissions line has four fields, from EnableScreenReaders at index 0 to
        ' PrintingPermissions at index 3, and no Enabled field.
        SW.Write("!!Details_PDF_PasswordSecurityPermissions!!" & Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & Details.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' Details_RTF has 8 fields, with PageRange at index 6 and RasterizationResolution at index
        ' 7.
        SW.Write("!!Details_RTF!!" & Details.RTF.Enabled & "||" & Details.RTF.Options.EmptyFirstPageHeaderFooter & "||" & Details.RTF.Options.ExportMode & "||" & Details.RTF.Options.ExportPageBreaks & "||" & Details.RTF.Options.ExportWatermarks & "||" & Details.RTF.Options.KeepRowHeight & "||" & Details.RTF.Options.PageRange & "||" & Details.RTF.Options.RasterizationResolution & vbCrLf)

        ' Details_Text has five fields: Enabled, the encoding display name at index 1, quoting at
        ' 2, the escaped separator at 3 and TextExportMode at 4.
        SW.Write("!!Details_Text!!" & Details.Text.Enabled & "||" & Details.Text.Options.Encoding.EncodingName & "||" & Details.Text.Options.QuoteStringsWithSeparators & "||" & Details.Text.Options.Separator.Replace("|", "PIPE") & "||" & Details.Text.Options.TextExportMode & vbCrLf)

        ' Details_XLS keeps the 17-field layout, with both suppress-warning flags at indexes 13
        ' and 14 just before TextExportMode.
        SW.Write("!!Details_XLS!!" & Details.XLS.Enabled & "||" & Details.XLS.Options.ExportHyperlinks & "||" & Details.XLS.Options.ExportMode & "||" & Details.XLS.Options.FitToPrintedPageHeight & "||" & Details.XLS.Options.FitToPrintedPageWidth & "||" & Details.XLS.Options.IgnoreErrors & "||" & Details.XLS.Options.PageRange & "||" & Details.XLS.Options.RasterizationResolution & "||" & Details.XLS.Options.RasterizeImages & "||" & Details.XLS.Options.RawDataMode & "||" & Details.XLS.Options.RightToLeftDocument & "||" & Details.XLS.Options.SheetName & "||" & Details.XLS.Options.ShowGridLines & "||" & Details.XLS.Options.Suppress256ColumnsWarning & "||" & Details.XLS.Options.Suppress65536RowsWarning & "||" & Details.XLS.Options.TextExportMode & "||" & Details.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Details_XLS_Document!!" & Details.XLS.Options.DocumentOptions.Application & "||" & Details.XLS.Options.DocumentOptions.Author & "||" & Details.XLS.Options.DocumentOptions.Category & "||" & Details.XLS.Options.DocumentOptions.Comments & "||" & Details.XLS.Options.DocumentOptions.Company & "||" & Details.XLS.Options.DocumentOptions.Subject & "||" & Details.XLS.Options.DocumentOptions.Tags & "||" & Details.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' The password goes first and the Type second, so a reader that reuses PDF parsing here
        ' would take the wrong field as the type.
        SW.Write("!!Details_XLS_Encryption!!" & AES.AES_Encrypt(Details.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Details.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' In the 43-field Details_XLSX line, SheetName is at index 29 and, like the XLS sheet
        ' name, is not escaped.
        SW.Write("!!Details_XLSX!!" & Details.XLSX.Enabled & "||" & Details.XLSX.Options.AllowBandHeaderCellMerge & "||" & Details.XLSX.Options.AllowCellMerge & "||" & Details.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & Details.XLSX.Options.AllowConditionalFormatting & "||" & Details.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & Details.XLSX.Options.AllowFixedColumns & "||" & Details.XLSX.Options.AllowGrouping & "||" & Details.XLSX.Options.AllowHyperLinks & "||" & Details.XLSX.Options.AllowLookupValues & "||" & Details.XLSX.Options.AllowSortingAndFiltering & "||" & Details.XLSX.Options.AllowSparklines & "||" & Details.XLSX.Options.ApplyFormattingToEntireColumn & "||" & Details.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & Details.XLSX.Options.BandedLayoutMode & "||" & Details.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & Details.XLSX.Options.ExportHyperlinks & "||" & Details.XLSX.Options.ExportMode & "||" & Details.XLSX.Options.ExportType & "||" & Details.XLSX.Options.FitToPrintedPageHeight & "||" & Details.XLSX.Options.FitToPrintedPageWidth & "||" & Details.XLSX.Options.GroupState & "||" & Details.XLSX.Options.IgnoreErrors & "||" & Details.XLSX.Options.LayoutMode & "||" & Details.XLSX.Options.PageRange & "||" & Details.XLSX.Options.RasterizationResolution & "||" & Details.XLSX.Options.RasterizeImages & "||" & Details.XLSX.Options.RawDataMode & "||" & Details.XLSX.Options.RightToLeftDocument & "||" & Details.XLSX.Options.SheetName & "||" & Details.XLSX.Options.ShowBandHeaders & "||" & Details.XLSX.Options.ShowColumnHeaders & "||" & Details.XLSX.Options.ShowGridLines & "||" & Details.XLSX.Options.ShowGroupSummaries & "||" & Details.XLSX.Options.ShowPageTitle & "||" & Details.XLSX.Options.ShowTotalSummaries & "||" & Details.XLSX.Options.SummaryCountBlankCells & "||" & Details.XLSX.Options.SuppressEmptyStrings & "||" & Details.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & Details.XLSX.Options.SuppressMaxColumnsWarning & "||" & Details.XLSX.Options.SuppressMaxRowsWarning & "||" & Details.XLSX.Options.TextExportMode & "||" & Details.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Details_XLSX_Document!!" & Details.XLSX.Options.DocumentOptions.Application & "||" & Details.XLSX.Options.DocumentOptions.Author & "||" & Details.XLSX.Options.DocumentOptions.Category & "||" & Details.XLSX.Options.DocumentOptions.Comments & "||" & Details.XLSX.Options.DocumentOptions.Company & "||" & Details.XLSX.Options.DocumentOptions.Subject & "||" & Details.XLSX.Options.DocumentOptions.Tags & "||" & Details.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Details_XLSX_Encryption ends the Details section. The Summary keys start on the next
        ' line.
        SW.Write("!!Details_XLSX_Encryption!!" & AES.AES_Encrypt(Details.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Details.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The Summary section has the same layout as Details, key for key, with the prefix
        ' "Summary_".
        SW.Write("!!Summary_Enabled!!" & Summary.Enabled & vbCrLf)
        ' Summary_UsePreviewExport takes the same place after Enabled that the Details preview
        ' flag has.
        SW.Write("!!Summary_UsePreviewExport!!" & Summary.UsePreviewExport & vbCrLf)
        ' Summary naming lines are read from the Summary object. A line copied from Details and
        ' left reading Details would store Details values under a Summary key, and the key text
        ' would not show it.
        SW.Write("!!Summary_FileName!!" & Summary.FileName & vbCrLf)
        SW.Write("!!Summary_ExportLocation!!" & Summary.ExportLocation & vbCrLf)
        SW.Write("!!Summary_AddDateAfter!!" & Summary.AddDateAfter & vbCrLf)
        SW.Write("!!Summary_AddDateBefore!!" & Summary.AddDateBefore & vbCrLf)
        ' Summary_DateValue keeps the shared position between AddDateBefore and DateFormat.
        SW.Write("!!Summary_DateValue!!" & Summary.DateValue & vbCrLf)
        SW.Write("!!Summary_DateFormat!!" & Summary.DateFormat & vbCrLf)

        ' Summary_CSV uses the same six-field layout and "PIPE" replacement on the separator as
        ' the other CSV lines.
        SW.Write("!!Summary_CSV!!" & Summary.CSV.Enabled & "||" & Summary.CSV.Options.QuoteStringsWithSeparators & "||" & Summary.CSV.Options.Separator.Replace("|", "PIPE") & "||" & Summary.CSV.Options.SkipEmptyColumns & "||" & Summary.CSV.Options.SkipEmptyRows & "||" & Summary.CSV.Options.TextExportMode & vbCrLf)
        ' Summary_DOCX has 11 fields. RasterizeImages is at index 9, just before TableLayout.
        SW.Write("!!Summary_DOCX!!" & Summary.DOCX.Enabled & "||" & Summary.DOCX.Options.AllowFloatingPictures & "||" & Summary.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & Summary.DOCX.Options.ExportMode & "||" & Summary.DOCX.Options.ExportPageBreaks & "||" & Summary.DOCX.Options.ExportWatermarks & "||" & Summary.DOCX.Options.KeepRowHeight & "||" & Summary.DOCX.Options.PageRange & "||" & Summary.DOCX.Options.RasterizationResolution & "||" & Summary.DOCX.Options.RasterizeImages & "||" & Summary.DOCX.Options.TableLayout & vbCrLf)
        ' The Summary DOCX document line has six free-text fields and no Enabled field.
        SW.Write("!!Summary_DOCX_Document!!" & Summary.DOCX.Options.DocumentOptions.Author & "||" & Summary.DOCX.Options.DocumentOptions.Category & "||" & Summary.DOCX.Options.DocumentOptions.Comments & "||" & Summary.DOCX.Options.DocumentOptions.Keywords & "||" & Summary.DOCX.Options.DocumentOptions.Subject & "||" & Summary.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' Summary_HTML has 15 fields. UseHRefHyperlinks is the last, at index 14.
        SW.Write("!!Summary_HTML!!" & Summary.HTML.Enabled & "||" & Summary.HTML.Options.AllowURLsWithJSContent & "||" & Summary.HTML.Options.CharacterSet & "||" & Summary.HTML.Options.EmbedImagesInHTML & "||" & Summary.HTML.Options.ExportMode & "||" & Summary.HTML.Options.ExportWatermarks & "||" & Summary.HTML.Options.InlineCss & "||" & Summary.HTML.Options.PageBorderColor.Name & "||" & Summary.HTML.Options.PageBorderWidth & "||" & Summary.HTML.Options.PageRange & "||" & Summary.HTML.Options.RasterizationResolution & "||" & Summary.HTML.Options.RemoveSecondarySymbols & "||" & Summary.HTML.Options.TableLayout & "||" & Summary.HTML.Options.Title & "||" & Summary.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Summary_Image writes Format through ToString at index 2, and
        ' RetainBackgroundTransparency is at index 7.
        SW.Write("!!Summary_Image!!" & Summary.Image.Enabled & "||" & Summary.Image.Options.ExportMode & "||" & Summary.Image.Options.Format.ToString & "||" & Summary.Image.Options.PageBorderColor.Name & "||" & Summary.Image.Options.PageBorderWidth & "||" & Summary.Image.Options.PageRange & "||" & Summary.Image.Options.Resolution & "||" & Summary.Image.Options.RetainBackgroundTransparency & "||" & Summary.Image.Options.TextRenderingMode & vbCrLf)

        ' Summary_MHT has 14 fields, since the embedded-images flag found on the HTML line is
        ' absent.
        SW.Write("!!Summary_MHT!!" & Summary.MHT.Enabled & "||" & Summary.MHT.Options.AllowURLsWithJSContent & "||" & Summary.MHT.Options.CharacterSet & "||" & Summary.MHT.Options.ExportMode & "||" & Summary.MHT.Options.ExportWatermarks & "||" & Summary.MHT.Options.InlineCss & "||" & Summary.MHT.Options.PageBorderColor.Name & "||" & Summary.MHT.Options.PageBorderWidth & "||" & Summary.MHT.Options.PageRange & "||" & Summary.MHT.Options.RasterizationResolution & "||" & Summary.MHT.Options.RemoveSecondarySymbols & "||" & Summary.MHT.Options.TableLayout & "||" & Summary.MHT.Options.Title & "||" & Summary.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' Summary_PDF has 10 fields, with AdditionalMetadata at index 1 right after Enabled.
        SW.Write("!!Summary_PDF!!" & Summary.PDF.Enabled & "||" & Summary.PDF.Options.AdditionalMetadata & "||" & Summary.PDF.Options.ConvertImagesToJpeg & "||" & Summary.PDF.Options.ExportEditingFieldsToAcroForms & "||" & Summary.PDF.Options.ImageQuality & "||" & Summary.PDF.Options.NeverEmbeddedFonts & "||" & Summary.PDF.Options.PageRange & "||" & Summary.PDF.Options.PdfACompatibility & "||" & Summary.PDF.Options.RasterizationResolution & "||" & Summary.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Summary_PDF_Document!!" & Summary.PDF.Options.DocumentOptions.Application & "||" & Summary.PDF.Options.DocumentOptions.Author & "||" & Summary.PDF.Options.DocumentOptions.Keywords & "||" & Summary.PDF.Options.DocumentOptions.Producer & "||" & Summary.PDF.Options.DocumentOptions.Subject & "||" & Summary.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' The Summary PDF password line has three fields: EncryptionLevel at index 0, then the two
        ' returned password texts.
        SW.Write("!!Summary_PDF_PasswordSecurity!!" & Summary.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(Summary.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(Summary.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The Summary permissions line has the same four flags in the same order as every other
        ' permissions line.
        SW.Write("!!Summary_PDF_PasswordSecurityPermissions!!" & Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & Summary.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' Summary_RTF has 8 fields. KeepRowHeight is at index 5.
        SW.Write("!!Summary_RTF!!" & Summary.RTF.Enabled & "||" & Summary.RTF.Options.EmptyFirstPageHeaderFooter & "||" & Summary.RTF.Options.ExportMode & "||" & Summary.RTF.Options.ExportPageBreaks & "||" & Summary.RTF.Options.ExportWatermarks & "||" & Summary.RTF.Options.KeepRowHeight & "||" & Summary.RTF.Options.PageRange & "||" & Summary.RTF.Options.RasterizationResolution & vbCrLf)

        ' Summary_Text stores the encoding's display name, so a reader has to map it back to an
        ' Encoding as for the other Text lines.
        SW.Write("!!Summary_Text!!" & Summary.Text.Enabled & "||" & Summary.Text.Options.Encoding.EncodingName & "||" & Summary.Text.Options.QuoteStringsWithSeparators & "||" & Summary.Text.Options.Separator.Replace("|", "PIPE") & "||" & Summary.Text.Options.TextExportMode & vbCrLf)

        ' Summary_XLS has 17 fields. WorkbookColorPaletteCompliance is the last, at index 16.
        SW.Write("!!Summary_XLS!!" & Summary.XLS.Enabled & "||" & Summary.XLS.Options.ExportHyperlinks & "||" & Summary.XLS.Options.ExportMode & "||" & Summary.XLS.Options.FitToPrintedPageHeight & "||" & Summary.XLS.Options.FitToPrintedPageWidth & "||" & Summary.XLS.Options.IgnoreErrors & "||" & Summary.XLS.Options.PageRange & "||" & Summary.XLS.Options.RasterizationResolution & "||" & Summary.XLS.Options.RasterizeImages & "||" & Summary.XLS.Options.RawDataMode & "||" & Summary.XLS.Options.RightToLeftDocument & "||" & Summary.XLS.Options.SheetName & "||" & Summary.XLS.Options.ShowGridLines & "||" & Summary.XLS.Options.Suppress256ColumnsWarning & "||" & Summary.XLS.Options.Suppress65536RowsWarning & "||" & Summary.XLS.Options.TextExportMode & "||" & Summary.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Summary_XLS_Document!!" & Summary.XLS.Options.DocumentOptions.Application & "||" & Summary.XLS.Options.DocumentOptions.Author & "||" & Summary.XLS.Options.DocumentOptions.Category & "||" & Summary.XLS.Options.DocumentOptions.Comments & "||" & Summary.XLS.Options.DocumentOptions.Company & "||" & Summary.XLS.Options.DocumentOptions.Subject & "||" & Summary.XLS.Options.DocumentOptions.Tags & "||" & Summary.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' Summary_XLS_Encryption puts the returned password text first and the Type second.
        SW.Write("!!Summary_XLS_Encryption!!" & AES.AES_Encrypt(Summary.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Summary.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' Summary_XLSX keeps the 43-field order. ExportType is at index 18 and GroupState at 21.
        SW.Write("!!Summary_XLSX!!" & Summary.XLSX.Enabled & "||" & Summary.XLSX.Options.AllowBandHeaderCellMerge & "||" & Summary.XLSX.Options.AllowCellMerge & "||" & Summary.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & Summary.XLSX.Options.AllowConditionalFormatting & "||" & Summary.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & Summary.XLSX.Options.AllowFixedColumns & "||" & Summary.XLSX.Options.AllowGrouping & "||" & Summary.XLSX.Options.AllowHyperLinks & "||" & Summary.XLSX.Options.AllowLookupValues & "||" & Summary.XLSX.Options.AllowSortingAndFiltering & "||" & Summary.XLSX.Options.AllowSparklines & "||" & Summary.XLSX.Options.ApplyFormattingToEntireColumn & "||" & Summary.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & Summary.XLSX.Options.BandedLayoutMode & "||" & Summary.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & Summary.XLSX.Options.ExportHyperlinks & "||" & Summary.XLSX.Options.ExportMode & "||" & Summary.XLSX.Options.ExportType & "||" & Summary.XLSX.Options.FitToPrintedPageHeight & "||" & Summary.XLSX.Options.FitToPrintedPageWidth & "||" & Summary.XLSX.Options.GroupState & "||" & Summary.XLSX.Options.IgnoreErrors & "||" & Summary.XLSX.Options.LayoutMode & "||" & Summary.XLSX.Options.PageRange & "||" & Summary.XLSX.Options.RasterizationResolution & "||" & Summary.XLSX.Options.RasterizeImages & "||" & Summary.XLSX.Options.RawDataMode & "||" & Summary.XLSX.Options.RightToLeftDocument & "||" & Summary.XLSX.Options.SheetName & "||" & Summary.XLSX.Options.ShowBandHeaders & "||" & Summary.XLSX.Options.ShowColumnHeaders & "||" & Summary.XLSX.Options.ShowGridLines & "||" & Summary.XLSX.Options.ShowGroupSummaries & "||" & Summary.XLSX.Options.ShowPageTitle & "||" & Summary.XLSX.Options.ShowTotalSummaries & "||" & Summary.XLSX.Options.SummaryCountBlankCells & "||" & Summary.XLSX.Options.SuppressEmptyStrings & "||" & Summary.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & Summary.XLSX.Options.SuppressMaxColumnsWarning & "||" & Summary.XLSX.Options.SuppressMaxRowsWarning & "||" & Summary.XLSX.Options.TextExportMode & "||" & Summary.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Summary_XLSX_Document!!" & Summary.XLSX.Options.DocumentOptions.Application & "||" & Summary.XLSX.Options.DocumentOptions.Author & "||" & Summary.XLSX.Options.DocumentOptions.Category & "||" & Summary.XLSX.Options.DocumentOptions.Comments & "||" & Summary.XLSX.Options.DocumentOptions.Company & "||" & Summary.XLSX.Options.DocumentOptions.Subject & "||" & Summary.XLSX.Options.DocumentOptions.Tags & "||" & Summary.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Summary_XLSX_Encryption ends the Summary section. The Pivot keys follow.
        SW.Write("!!Summary_XLSX_Encryption!!" & AES.AES_Encrypt(Summary.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Summary.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' The Pivot section has the same layout as Details, key for key, with the prefix "Pivot_".
        SW.Write("!!Pivot_Enabled!!" & Pivot.Enabled & vbCrLf)
        ' Pivot_UsePreviewExport is the last preview-export line in the block. The two sections
        ' after Pivot have none.
        SW.Write("!!Pivot_UsePreviewExport!!" & Pivot.UsePreviewExport & vbCrLf)
        ' Pivot naming and date lines repeat the shared keys under the "Pivot_" prefix and are
        ' read from the Pivot object.
        SW.Write("!!Pivot_FileName!!" & Pivot.FileName & vbCrLf)
        SW.Write("!!Pivot_ExportLocation!!" & Pivot.ExportLocation & vbCrLf)
        SW.Write("!!Pivot_AddDateAfter!!" & Pivot.AddDateAfter & vbCrLf)
        SW.Write("!!Pivot_AddDateBefore!!" & Pivot.AddDateBefore & vbCrLf)
        ' Pivot_DateValue keeps the shared position between AddDateBefore and DateFormat.
        SW.Write("!!Pivot_DateValue!!" & Pivot.DateValue & vbCrLf)
        SW.Write("!!Pivot_DateFormat!!" & Pivot.DateFormat & vbCrLf)

        ' Pivot_CSV has six fields. SkipEmptyColumns and SkipEmptyRows are at indexes 3 and 4,
        ' after the escaped separator.
        SW.Write("!!Pivot_CSV!!" & Pivot.CSV.Enabled & "||" & Pivot.CSV.Options.QuoteStringsWithSeparators & "||" & Pivot.CSV.Options.Separator.Replace("|", "PIPE") & "||" & Pivot.CSV.Options.SkipEmptyColumns & "||" & Pivot.CSV.Options.SkipEmptyRows & "||" & Pivot.CSV.Options.TextExportMode & vbCrLf)
        ' Pivot_DOCX has the 11-field DOCX layout. KeepRowHeight is at index 6.
        SW.Write("!!Pivot_DOCX!!" & Pivot.DOCX.Enabled & "||" & Pivot.DOCX.Options.AllowFloatingPictures & "||" & Pivot.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & Pivot.DOCX.Options.ExportMode & "||" & Pivot.DOCX.Options.ExportPageBreaks & "||" & Pivot.DOCX.Options.ExportWatermarks & "||" & Pivot.DOCX.Options.KeepRowHeight & "||" & Pivot.DOCX.Options.PageRange & "||" & Pivot.DOCX.Options.RasterizationResolution & "||" & Pivot.DOCX.Options.RasterizeImages & "||" & Pivot.DOCX.Options.TableLayout & vbCrLf)
        ' The Pivot DOCX document line has six free-text fields and no Enabled field.
        SW.Write("!!Pivot_DOCX_Document!!" & Pivot.DOCX.Options.DocumentOptions.Author & "||" & Pivot.DOCX.Options.DocumentOptions.Category & "||" & Pivot.DOCX.Options.DocumentOptions.Comments & "||" & Pivot.DOCX.Options.DocumentOptions.Keywords & "||" & Pivot.DOCX.Options.DocumentOptions.Subject & "||" & Pivot.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' Pivot_HTML has 15 fields. InlineCss is at index 6, just before PageBorderColor.Name.
        SW.Write("!!Pivot_HTML!!" & Pivot.HTML.Enabled & "||" & Pivot.HTML.Options.AllowURLsWithJSContent & "||" & Pivot.HTML.Options.CharacterSet & "||" & Pivot.HTML.Options.EmbedImagesInHTML & "||" & Pivot.HTML.Options.ExportMode & "||" & Pivot.HTML.Options.ExportWatermarks & "||" & Pivot.HTML.Options.InlineCss & "||" & Pivot.HTML.Options.PageBorderColor.Name & "||" & Pivot.HTML.Options.PageBorderWidth & "||" & Pivot.HTML.Options.PageRange & "||" & Pivot.HTML.Options.RasterizationResolution & "||" & Pivot.HTML.Options.RemoveSecondarySymbols & "||" & Pivot.HTML.Options.TableLayout & "||" & Pivot.HTML.Options.Title & "||" & Pivot.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Pivot_Image has nine fields. Resolution is at index 6 and is the only resolution field
        ' on an image line.
        SW.Write("!!Pivot_Image!!" & Pivot.Image.Enabled & "||" & Pivot.Image.Options.ExportMode & "||" & Pivot.Image.Options.Format.ToString & "||" & Pivot.Image.Options.PageBorderColor.Name & "||" & Pivot.Image.Options.PageBorderWidth & "||" & Pivot.Image.Options.PageRange & "||" & Pivot.Image.Options.Resolution & "||" & Pivot.Image.Options.RetainBackgroundTransparency & "||" & Pivot.Image.Options.TextRenderingMode & vbCrLf)

        ' Pivot_MHT has 14 fields. PageBorderWidth is at index 7, one lower than on the HTML line.
        SW.Write("!!Pivot_MHT!!" & Pivot.MHT.Enabled & "||" & Pivot.MHT.Options.AllowURLsWithJSContent & "||" & Pivot.MHT.Options.CharacterSet & "||" & Pivot.MHT.Options.ExportMode & "||" & Pivot.MHT.Options.ExportWatermarks & "||" & Pivot.MHT.Options.InlineCss & "||" & Pivot.MHT.Options.PageBorderColor.Name & "||" & Pivot.MHT.Options.PageBorderWidth & "||" & Pivot.MHT.Options.PageRange & "||" & Pivot.MHT.Options.RasterizationResolution & "||" & Pivot.MHT.Options.RemoveSecondarySymbols & "||" & Pivot.MHT.Options.TableLayout & "||" & Pivot.MHT.Options.Title & "||" & Pivot.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' Pivot_PDF has 10 fields. RasterizationResolution is at index 8.
        SW.Write("!!Pivot_PDF!!" & Pivot.PDF.Enabled & "||" & Pivot.PDF.Options.AdditionalMetadata & "||" & Pivot.PDF.Options.ConvertImagesToJpeg & "||" & Pivot.PDF.Options.ExportEditingFieldsToAcroForms & "||" & Pivot.PDF.Options.ImageQuality & "||" & Pivot.PDF.Options.NeverEmbeddedFonts & "||" & Pivot.PDF.Options.PageRange & "||" & Pivot.PDF.Options.PdfACompatibility & "||" & Pivot.PDF.Options.RasterizationResolution & "||" & Pivot.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        ' The Pivot PDF document line has six fields, with Producer at index 3.
        SW.Write("!!Pivot_PDF_Document!!" & Pivot.PDF.Options.DocumentOptions.Application & "||" & Pivot.PDF.Options.DocumentOptions.Author & "||" & Pivot.PDF.Options.DocumentOptions.Keywords & "||" & Pivot.PDF.Options.DocumentOptions.Producer & "||" & Pivot.PDF.Options.DocumentOptions.Subject & "||" & Pivot.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' Both Pivot PDF passwords go through AES.AES_Encrypt separately, so each yields its own
        ' field, at index 1 and index 2.
        SW.Write("!!Pivot_PDF_PasswordSecurity!!" & Pivot.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(Pivot.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(Pivot.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The Pivot permissions line writes four flags with no Enabled field.
        SW.Write("!!Pivot_PDF_PasswordSecurityPermissions!!" & Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & Pivot.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' Pivot_RTF has 8 fields. ExportWatermarks is at index 4.
        SW.Write("!!Pivot_RTF!!" & Pivot.RTF.Enabled & "||" & Pivot.RTF.Options.EmptyFirstPageHeaderFooter & "||" & Pivot.RTF.Options.ExportMode & "||" & Pivot.RTF.Options.ExportPageBreaks & "||" & Pivot.RTF.Options.ExportWatermarks & "||" & Pivot.RTF.Options.KeepRowHeight & "||" & Pivot.RTF.Options.PageRange & "||" & Pivot.RTF.Options.RasterizationResolution & vbCrLf)

        ' Pivot_Text writes the separator at index 3 after the "PIPE" replacement.
        SW.Write("!!Pivot_Text!!" & Pivot.Text.Enabled & "||" & Pivot.Text.Options.Encoding.EncodingName & "||" & Pivot.Text.Options.QuoteStringsWithSeparators & "||" & Pivot.Text.Options.Separator.Replace("|", "PIPE") & "||" & Pivot.Text.Options.TextExportMode & vbCrLf)

        ' Pivot_XLS has 17 fields. RawDataMode is at index 9.
        SW.Write("!!Pivot_XLS!!" & Pivot.XLS.Enabled & "||" & Pivot.XLS.Options.ExportHyperlinks & "||" & Pivot.XLS.Options.ExportMode & "||" & Pivot.XLS.Options.FitToPrintedPageHeight & "||" & Pivot.XLS.Options.FitToPrintedPageWidth & "||" & Pivot.XLS.Options.IgnoreErrors & "||" & Pivot.XLS.Options.PageRange & "||" & Pivot.XLS.Options.RasterizationResolution & "||" & Pivot.XLS.Options.RasterizeImages & "||" & Pivot.XLS.Options.RawDataMode & "||" & Pivot.XLS.Options.RightToLeftDocument & "||" & Pivot.XLS.Options.SheetName & "||" & Pivot.XLS.Options.ShowGridLines & "||" & Pivot.XLS.Options.Suppress256ColumnsWarning & "||" & Pivot.XLS.Options.Suppress65536RowsWarning & "||" & Pivot.XLS.Options.TextExportMode & "||" & Pivot.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        ' The Pivot XLS document line has 8 fields. Company is at index 4 and Tags at index 6.
        SW.Write("!!Pivot_XLS_Document!!" & Pivot.XLS.Options.DocumentOptions.Application & "||" & Pivot.XLS.Options.DocumentOptions.Author & "||" & Pivot.XLS.Options.DocumentOptions.Category & "||" & Pivot.XLS.Options.DocumentOptions.Comments & "||" & Pivot.XLS.Options.DocumentOptions.Company & "||" & Pivot.XLS.Options.DocumentOptions.Subject & "||" & Pivot.XLS.Options.DocumentOptions.Tags & "||" & Pivot.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' Pivot_XLS_Encryption has two fields, password text first and Type second.
        SW.Write("!!Pivot_XLS_Encryption!!" & AES.AES_Encrypt(Pivot.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Pivot.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' Pivot_XLSX keeps the 43-field order. LayoutMode is at index 23 and PageRange at 24.
        SW.Write("!!Pivot_XLSX!!" & Pivot.XLSX.Enabled & "||" & Pivot.XLSX.Options.AllowBandHeaderCellMerge & "||" & Pivot.XLSX.Options.AllowCellMerge & "||" & Pivot.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & Pivot.XLSX.Options.AllowConditionalFormatting & "||" & Pivot.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & Pivot.XLSX.Options.AllowFixedColumns & "||" & Pivot.XLSX.Options.AllowGrouping & "||" & Pivot.XLSX.Options.AllowHyperLinks & "||" & Pivot.XLSX.Options.AllowLookupValues & "||" & Pivot.XLSX.Options.AllowSortingAndFiltering & "||" & Pivot.XLSX.Options.AllowSparklines & "||" & Pivot.XLSX.Options.ApplyFormattingToEntireColumn & "||" & Pivot.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & Pivot.XLSX.Options.BandedLayoutMode & "||" & Pivot.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & Pivot.XLSX.Options.ExportHyperlinks & "||" & Pivot.XLSX.Options.ExportMode & "||" & Pivot.XLSX.Options.ExportType & "||" & Pivot.XLSX.Options.FitToPrintedPageHeight & "||" & Pivot.XLSX.Options.FitToPrintedPageWidth & "||" & Pivot.XLSX.Options.GroupState & "||" & Pivot.XLSX.Options.IgnoreErrors & "||" & Pivot.XLSX.Options.LayoutMode & "||" & Pivot.XLSX.Options.PageRange & "||" & Pivot.XLSX.Options.RasterizationResolution & "||" & Pivot.XLSX.Options.RasterizeImages & "||" & Pivot.XLSX.Options.RawDataMode & "||" & Pivot.XLSX.Options.RightToLeftDocument & "||" & Pivot.XLSX.Options.SheetName & "||" & Pivot.XLSX.Options.ShowBandHeaders & "||" & Pivot.XLSX.Options.ShowColumnHeaders & "||" & Pivot.XLSX.Options.ShowGridLines & "||" & Pivot.XLSX.Options.ShowGroupSummaries & "||" & Pivot.XLSX.Options.ShowPageTitle & "||" & Pivot.XLSX.Options.ShowTotalSummaries & "||" & Pivot.XLSX.Options.SummaryCountBlankCells & "||" & Pivot.XLSX.Options.SuppressEmptyStrings & "||" & Pivot.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & Pivot.XLSX.Options.SuppressMaxColumnsWarning & "||" & Pivot.XLSX.Options.SuppressMaxRowsWarning & "||" & Pivot.XLSX.Options.TextExportMode & "||" & Pivot.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Pivot_XLSX_Document!!" & Pivot.XLSX.Options.DocumentOptions.Application & "||" & Pivot.XLSX.Options.DocumentOptions.Author & "||" & Pivot.XLSX.Options.DocumentOptions.Category & "||" & Pivot.XLSX.Options.DocumentOptions.Comments & "||" & Pivot.XLSX.Options.DocumentOptions.Company & "||" & Pivot.XLSX.Options.DocumentOptions.Subject & "||" & Pivot.XLSX.Options.DocumentOptions.Tags & "||" & Pivot.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Pivot_XLSX_Encryption ends the Pivot section. The Gauge keys follow.
        SW.Write("!!Pivot_XLSX_Encryption!!" & AES.AES_Encrypt(Pivot.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Pivot.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Gauge, like Chart, has no UsePreviewExport line. Its keys otherwise follow the same
        ' layout with the prefix "Gauge_".
        SW.Write("!!Gauge_Enabled!!" & Gauge.Enabled & vbCrLf)
        ' Gauge_FileName comes directly after Gauge_Enabled, so the Gauge naming lines start one
        ' line earlier than in the Details, Summary and Pivot sections.
        SW.Write("!!Gauge_FileName!!" & Gauge.FileName & vbCrLf)
        SW.Write("!!Gauge_ExportLocation!!" & Gauge.ExportLocation & vbCrLf)
        SW.Write("!!Gauge_AddDateAfter!!" & Gauge.AddDateAfter & vbCrLf)
        SW.Write("!!Gauge_AddDateBefore!!" & Gauge.AddDateBefore & vbCrLf)
        ' Gauge_DateValue keeps the shared position between AddDateBefore and DateFormat.
        SW.Write("!!Gauge_DateValue!!" & Gauge.DateValue & vbCrLf)
        SW.Write("!!Gauge_DateFormat!!" & Gauge.DateFormat & vbCrLf)

        ' Gauge_CSV uses the six-field CSV layout, and its separator gets the same "|" to "PIPE"
        ' replacement.
        SW.Write("!!Gauge_CSV!!" & Gauge.CSV.Enabled & "||" & Gauge.CSV.Options.QuoteStringsWithSeparators & "||" & Gauge.CSV.Options.Separator.Replace("|", "PIPE") & "||" & Gauge.CSV.Options.SkipEmptyColumns & "||" & Gauge.CSV.Options.SkipEmptyRows & "||" & Gauge.CSV.Options.TextExportMode & vbCrLf)
        ' Gauge_DOCX has the 11-field DOCX layout. ExportPageBreaks is at index 4.
        SW.Write("!!Gauge_DOCX!!" & Gauge.DOCX.Enabled & "||" & Gauge.DOCX.Options.AllowFloatingPictures & "||" & Gauge.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & Gauge.DOCX.Options.ExportMode & "||" & Gauge.DOCX.Options.ExportPageBreaks & "||" & Gauge.DOCX.Options.ExportWatermarks & "||" & Gauge.DOCX.Options.KeepRowHeight & "||" & Gauge.DOCX.Options.PageRange & "||" & Gauge.DOCX.Options.RasterizationResolution & "||" & Gauge.DOCX.Options.RasterizeImages & "||" & Gauge.DOCX.Options.TableLayout & vbCrLf)
        ' The Gauge DOCX document line has six free-text fields, with Keywords at index 3.
        SW.Write("!!Gauge_DOCX_Document!!" & Gauge.DOCX.Options.DocumentOptions.Author & "||" & Gauge.DOCX.Options.DocumentOptions.Category & "||" & Gauge.DOCX.Options.DocumentOptions.Comments & "||" & Gauge.DOCX.Options.DocumentOptions.Keywords & "||" & Gauge.DOCX.Options.DocumentOptions.Subject & "||" & Gauge.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' Gauge_HTML has 15 fields. CharacterSet is at index 2.
        SW.Write("!!Gauge_HTML!!" & Gauge.HTML.Enabled & "||" & Gauge.HTML.Options.AllowURLsWithJSContent & "||" & Gauge.HTML.Options.CharacterSet & "||" & Gauge.HTML.Options.EmbedImagesInHTML & "||" & Gauge.HTML.Options.ExportMode & "||" & Gauge.HTML.Options.ExportWatermarks & "||" & Gauge.HTML.Options.InlineCss & "||" & Gauge.HTML.Options.PageBorderColor.Name & "||" & Gauge.HTML.Options.PageBorderWidth & "||" & Gauge.HTML.Options.PageRange & "||" & Gauge.HTML.Options.RasterizationResolution & "||" & Gauge.HTML.Options.RemoveSecondarySymbols & "||" & Gauge.HTML.Options.TableLayout & "||" & Gauge.HTML.Options.Title & "||" & Gauge.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Gauge_Image has nine fields. PageBorderColor.Name is at index 3 and, as on the HTML
        ' lines, may be a known name or hex digits.
        SW.Write("!!Gauge_Image!!" & Gauge.Image.Enabled & "||" & Gauge.Image.Options.ExportMode & "||" & Gauge.Image.Options.Format.ToString & "||" & Gauge.Image.Options.PageBorderColor.Name & "||" & Gauge.Image.Options.PageBorderWidth & "||" & Gauge.Image.Options.PageRange & "||" & Gauge.Image.Options.Resolution & "||" & Gauge.Image.Options.RetainBackgroundTransparency & "||" & Gauge.Image.Options.TextRenderingMode & vbCrLf)

        ' Gauge_MHT has 14 fields, ending with UseHRefHyperlinks at index 13.
        SW.Write("!!Gauge_MHT!!" & Gauge.MHT.Enabled & "||" & Gauge.MHT.Options.AllowURLsWithJSContent & "||" & Gauge.MHT.Options.CharacterSet & "||" & Gauge.MHT.Options.ExportMode & "||" & Gauge.MHT.Options.ExportWatermarks & "||" & Gauge.MHT.Options.InlineCss & "||" & Gauge.MHT.Options.PageBorderColor.Name & "||" & Gauge.MHT.Options.PageBorderWidth & "||" & Gauge.MHT.Options.PageRange & "||" & Gauge.MHT.Options.RasterizationResolution & "||" & Gauge.MHT.Options.RemoveSecondarySymbols & "||" & Gauge.MHT.Options.TableLayout & "||" & Gauge.MHT.Options.Title & "||" & Gauge.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' Gauge_PDF has 10 fields. ConvertImagesToJpeg is at index 2.
        SW.Write("!!Gauge_PDF!!" & Gauge.PDF.Enabled & "||" & Gauge.PDF.Options.AdditionalMetadata & "||" & Gauge.PDF.Options.ConvertImagesToJpeg & "||" & Gauge.PDF.Options.ExportEditingFieldsToAcroForms & "||" & Gauge.PDF.Options.ImageQuality & "||" & Gauge.PDF.Options.NeverEmbeddedFonts & "||" & Gauge.PDF.Options.PageRange & "||" & Gauge.PDF.Options.PdfACompatibility & "||" & Gauge.PDF.Options.RasterizationResolution & "||" & Gauge.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        SW.Write("!!Gauge_PDF_Document!!" & Gauge.PDF.Options.DocumentOptions.Application & "||" & Gauge.PDF.Options.DocumentOptions.Author & "||" & Gauge.PDF.Options.DocumentOptions.Keywords & "||" & Gauge.PDF.Options.DocumentOptions.Producer & "||" & Gauge.PDF.Options.DocumentOptions.Subject & "||" & Gauge.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' The Gauge PDF password line keeps the order level, open password, permissions password.
        SW.Write("!!Gauge_PDF_PasswordSecurity!!" & Gauge.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(Gauge.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(Gauge.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The Gauge permissions line writes four flags with no Enabled field.
        SW.Write("!!Gauge_PDF_PasswordSecurityPermissions!!" & Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & Gauge.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' Gauge_RTF has 8 fields. EmptyFirstPageHeaderFooter is at index 1.
        SW.Write("!!Gauge_RTF!!" & Gauge.RTF.Enabled & "||" & Gauge.RTF.Options.EmptyFirstPageHeaderFooter & "||" & Gauge.RTF.Options.ExportMode & "||" & Gauge.RTF.Options.ExportPageBreaks & "||" & Gauge.RTF.Options.ExportWatermarks & "||" & Gauge.RTF.Options.KeepRowHeight & "||" & Gauge.RTF.Options.PageRange & "||" & Gauge.RTF.Options.RasterizationResolution & vbCrLf)

        ' Gauge_Text stores the encoding display name at index 1 and TextExportMode last, at index
        ' 4.
        SW.Write("!!Gauge_Text!!" & Gauge.Text.Enabled & "||" & Gauge.Text.Options.Encoding.EncodingName & "||" & Gauge.Text.Options.QuoteStringsWithSeparators & "||" & Gauge.Text.Options.Separator.Replace("|", "PIPE") & "||" & Gauge.Text.Options.TextExportMode & vbCrLf)

        ' Gauge_XLS has 17 fields. FitToPrintedPageHeight and FitToPrintedPageWidth are at indexes
        ' 3 and 4.
        SW.Write("!!Gauge_XLS!!" & Gauge.XLS.Enabled & "||" & Gauge.XLS.Options.ExportHyperlinks & "||" & Gauge.XLS.Options.ExportMode & "||" & Gauge.XLS.Options.FitToPrintedPageHeight & "||" & Gauge.XLS.Options.FitToPrintedPageWidth & "||" & Gauge.XLS.Options.IgnoreErrors & "||" & Gauge.XLS.Options.PageRange & "||" & Gauge.XLS.Options.RasterizationResolution & "||" & Gauge.XLS.Options.RasterizeImages & "||" & Gauge.XLS.Options.RawDataMode & "||" & Gauge.XLS.Options.RightToLeftDocument & "||" & Gauge.XLS.Options.SheetName & "||" & Gauge.XLS.Options.ShowGridLines & "||" & Gauge.XLS.Options.Suppress256ColumnsWarning & "||" & Gauge.XLS.Options.Suppress65536RowsWarning & "||" & Gauge.XLS.Options.TextExportMode & "||" & Gauge.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Gauge_XLS_Document!!" & Gauge.XLS.Options.DocumentOptions.Application & "||" & Gauge.XLS.Options.DocumentOptions.Author & "||" & Gauge.XLS.Options.DocumentOptions.Category & "||" & Gauge.XLS.Options.DocumentOptions.Comments & "||" & Gauge.XLS.Options.DocumentOptions.Company & "||" & Gauge.XLS.Options.DocumentOptions.Subject & "||" & Gauge.XLS.Options.DocumentOptions.Tags & "||" & Gauge.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' Gauge_XLS_Encryption has two fields, password text first and Type second.
        SW.Write("!!Gauge_XLS_Encryption!!" & AES.AES_Encrypt(Gauge.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Gauge.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' Gauge_XLSX keeps the 43-field order. UnboundExpressionExportMode is the last, at index
        ' 42.
        SW.Write("!!Gauge_XLSX!!" & Gauge.XLSX.Enabled & "||" & Gauge.XLSX.Options.AllowBandHeaderCellMerge & "||" & Gauge.XLSX.Options.AllowCellMerge & "||" & Gauge.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & Gauge.XLSX.Options.AllowConditionalFormatting & "||" & Gauge.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & Gauge.XLSX.Options.AllowFixedColumns & "||" & Gauge.XLSX.Options.AllowGrouping & "||" & Gauge.XLSX.Options.AllowHyperLinks & "||" & Gauge.XLSX.Options.AllowLookupValues & "||" & Gauge.XLSX.Options.AllowSortingAndFiltering & "||" & Gauge.XLSX.Options.AllowSparklines & "||" & Gauge.XLSX.Options.ApplyFormattingToEntireColumn & "||" & Gauge.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & Gauge.XLSX.Options.BandedLayoutMode & "||" & Gauge.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & Gauge.XLSX.Options.ExportHyperlinks & "||" & Gauge.XLSX.Options.ExportMode & "||" & Gauge.XLSX.Options.ExportType & "||" & Gauge.XLSX.Options.FitToPrintedPageHeight & "||" & Gauge.XLSX.Options.FitToPrintedPageWidth & "||" & Gauge.XLSX.Options.GroupState & "||" & Gauge.XLSX.Options.IgnoreErrors & "||" & Gauge.XLSX.Options.LayoutMode & "||" & Gauge.XLSX.Options.PageRange & "||" & Gauge.XLSX.Options.RasterizationResolution & "||" & Gauge.XLSX.Options.RasterizeImages & "||" & Gauge.XLSX.Options.RawDataMode & "||" & Gauge.XLSX.Options.RightToLeftDocument & "||" & Gauge.XLSX.Options.SheetName & "||" & Gauge.XLSX.Options.ShowBandHeaders & "||" & Gauge.XLSX.Options.ShowColumnHeaders & "||" & Gauge.XLSX.Options.ShowGridLines & "||" & Gauge.XLSX.Options.ShowGroupSummaries & "||" & Gauge.XLSX.Options.ShowPageTitle & "||" & Gauge.XLSX.Options.ShowTotalSummaries & "||" & Gauge.XLSX.Options.SummaryCountBlankCells & "||" & Gauge.XLSX.Options.SuppressEmptyStrings & "||" & Gauge.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & Gauge.XLSX.Options.SuppressMaxColumnsWarning & "||" & Gauge.XLSX.Options.SuppressMaxRowsWarning & "||" & Gauge.XLSX.Options.TextExportMode & "||" & Gauge.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        SW.Write("!!Gauge_XLSX_Document!!" & Gauge.XLSX.Options.DocumentOptions.Application & "||" & Gauge.XLSX.Options.DocumentOptions.Author & "||" & Gauge.XLSX.Options.DocumentOptions.Category & "||" & Gauge.XLSX.Options.DocumentOptions.Comments & "||" & Gauge.XLSX.Options.DocumentOptions.Company & "||" & Gauge.XLSX.Options.DocumentOptions.Subject & "||" & Gauge.XLSX.Options.DocumentOptions.Tags & "||" & Gauge.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Gauge_XLSX_Encryption ends the Gauge section. The Chart keys follow.
        SW.Write("!!Gauge_XLSX_Encryption!!" & AES.AES_Encrypt(Gauge.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Gauge.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Chart uses the Gauge layout with the prefix "Chart_" and is the last output section in
        ' the block.
        SW.Write("!!Chart_Enabled!!" & Chart.Enabled & vbCrLf)
        ' Chart_FileName follows Chart_Enabled directly, as in the Gauge section.
        SW.Write("!!Chart_FileName!!" & Chart.FileName & vbCrLf)
        SW.Write("!!Chart_ExportLocation!!" & Chart.ExportLocation & vbCrLf)
        SW.Write("!!Chart_AddDateAfter!!" & Chart.AddDateAfter & vbCrLf)
        SW.Write("!!Chart_AddDateBefore!!" & Chart.AddDateBefore & vbCrLf)
        ' Chart_DateValue keeps the shared position between AddDateBefore and DateFormat.
        SW.Write("!!Chart_DateValue!!" & Chart.DateValue & vbCrLf)
        SW.Write("!!Chart_DateFormat!!" & Chart.DateFormat & vbCrLf)

        ' Chart_CSV uses the six-field CSV layout. QuoteStringsWithSeparators is at index 1.
        SW.Write("!!Chart_CSV!!" & Chart.CSV.Enabled & "||" & Chart.CSV.Options.QuoteStringsWithSeparators & "||" & Chart.CSV.Options.Separator.Replace("|", "PIPE") & "||" & Chart.CSV.Options.SkipEmptyColumns & "||" & Chart.CSV.Options.SkipEmptyRows & "||" & Chart.CSV.Options.TextExportMode & vbCrLf)
        ' Chart_DOCX has the 11-field DOCX layout. EmptyFirstPageHeaderFooter is at index 2.
        SW.Write("!!Chart_DOCX!!" & Chart.DOCX.Enabled & "||" & Chart.DOCX.Options.AllowFloatingPictures & "||" & Chart.DOCX.Options.EmptyFirstPageHeaderFooter & "||" & Chart.DOCX.Options.ExportMode & "||" & Chart.DOCX.Options.ExportPageBreaks & "||" & Chart.DOCX.Options.ExportWatermarks & "||" & Chart.DOCX.Options.KeepRowHeight & "||" & Chart.DOCX.Options.PageRange & "||" & Chart.DOCX.Options.RasterizationResolution & "||" & Chart.DOCX.Options.RasterizeImages & "||" & Chart.DOCX.Options.TableLayout & vbCrLf)
        ' The Chart DOCX document line has six free-text fields and no Enabled field.
        SW.Write("!!Chart_DOCX_Document!!" & Chart.DOCX.Options.DocumentOptions.Author & "||" & Chart.DOCX.Options.DocumentOptions.Category & "||" & Chart.DOCX.Options.DocumentOptions.Comments & "||" & Chart.DOCX.Options.DocumentOptions.Keywords & "||" & Chart.DOCX.Options.DocumentOptions.Subject & "||" & Chart.DOCX.Options.DocumentOptions.Title & vbCrLf)

        ' Chart_HTML has 15 fields. RemoveSecondarySymbols is at index 11.
        SW.Write("!!Chart_HTML!!" & Chart.HTML.Enabled & "||" & Chart.HTML.Options.AllowURLsWithJSContent & "||" & Chart.HTML.Options.CharacterSet & "||" & Chart.HTML.Options.EmbedImagesInHTML & "||" & Chart.HTML.Options.ExportMode & "||" & Chart.HTML.Options.ExportWatermarks & "||" & Chart.HTML.Options.InlineCss & "||" & Chart.HTML.Options.PageBorderColor.Name & "||" & Chart.HTML.Options.PageBorderWidth & "||" & Chart.HTML.Options.PageRange & "||" & Chart.HTML.Options.RasterizationResolution & "||" & Chart.HTML.Options.RemoveSecondarySymbols & "||" & Chart.HTML.Options.TableLayout & "||" & Chart.HTML.Options.Title & "||" & Chart.HTML.Options.UseHRefHyperlinks & vbCrLf)

        ' Chart_Image has nine fields. TextRenderingMode is the last, at index 8.
        SW.Write("!!Chart_Image!!" & Chart.Image.Enabled & "||" & Chart.Image.Options.ExportMode & "||" & Chart.Image.Options.Format.ToString & "||" & Chart.Image.Options.PageBorderColor.Name & "||" & Chart.Image.Options.PageBorderWidth & "||" & Chart.Image.Options.PageRange & "||" & Chart.Image.Options.Resolution & "||" & Chart.Image.Options.RetainBackgroundTransparency & "||" & Chart.Image.Options.TextRenderingMode & vbCrLf)

        ' Chart_MHT has 14 fields. TableLayout is at index 11.
        SW.Write("!!Chart_MHT!!" & Chart.MHT.Enabled & "||" & Chart.MHT.Options.AllowURLsWithJSContent & "||" & Chart.MHT.Options.CharacterSet & "||" & Chart.MHT.Options.ExportMode & "||" & Chart.MHT.Options.ExportWatermarks & "||" & Chart.MHT.Options.InlineCss & "||" & Chart.MHT.Options.PageBorderColor.Name & "||" & Chart.MHT.Options.PageBorderWidth & "||" & Chart.MHT.Options.PageRange & "||" & Chart.MHT.Options.RasterizationResolution & "||" & Chart.MHT.Options.RemoveSecondarySymbols & "||" & Chart.MHT.Options.TableLayout & "||" & Chart.MHT.Options.Title & "||" & Chart.MHT.Options.UseHRefHyperlinks & vbCrLf)

        ' Chart_PDF has 10 fields. NeverEmbeddedFonts is at index 5.
        SW.Write("!!Chart_PDF!!" & Chart.PDF.Enabled & "||" & Chart.PDF.Options.AdditionalMetadata & "||" & Chart.PDF.Options.ConvertImagesToJpeg & "||" & Chart.PDF.Options.ExportEditingFieldsToAcroForms & "||" & Chart.PDF.Options.ImageQuality & "||" & Chart.PDF.Options.NeverEmbeddedFonts & "||" & Chart.PDF.Options.PageRange & "||" & Chart.PDF.Options.PdfACompatibility & "||" & Chart.PDF.Options.RasterizationResolution & "||" & Chart.PDF.Options.ShowPrintDialogOnOpen & vbCrLf)
        ' The Chart PDF document line has six fields, ending with Title at index 5.
        SW.Write("!!Chart_PDF_Document!!" & Chart.PDF.Options.DocumentOptions.Application & "||" & Chart.PDF.Options.DocumentOptions.Author & "||" & Chart.PDF.Options.DocumentOptions.Keywords & "||" & Chart.PDF.Options.DocumentOptions.Producer & "||" & Chart.PDF.Options.DocumentOptions.Subject & "||" & Chart.PDF.Options.DocumentOptions.Title & vbCrLf)
        ' The Chart PDF password line keeps the order level, open password, permissions password.
        SW.Write("!!Chart_PDF_PasswordSecurity!!" & Chart.PDF.Options.PasswordSecurityOptions.EncryptionLevel & "||" & AES.AES_Encrypt(Chart.PDF.Options.PasswordSecurityOptions.OpenPassword, Environment.MachineName, True) & "||" & AES.AES_Encrypt(Chart.PDF.Options.PasswordSecurityOptions.PermissionsPassword, Environment.MachineName, True) & vbCrLf)
        ' The Chart permissions line writes four flags. ChangingPermissions is at index 1.
        SW.Write("!!Chart_PDF_PasswordSecurityPermissions!!" & Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders & "||" & Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions & "||" & Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying & "||" & Chart.PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions & vbCrLf)

        ' Chart_RTF has 8 fields. ExportPageBreaks is at index 3.
        SW.Write("!!Chart_RTF!!" & Chart.RTF.Enabled & "||" & Chart.RTF.Options.EmptyFirstPageHeaderFooter & "||" & Chart.RTF.Options.ExportMode & "||" & Chart.RTF.Options.ExportPageBreaks & "||" & Chart.RTF.Options.ExportWatermarks & "||" & Chart.RTF.Options.KeepRowHeight & "||" & Chart.RTF.Options.PageRange & "||" & Chart.RTF.Options.RasterizationResolution & vbCrLf)

        ' Chart_Text is the last Text line. Its separator, at index 3, gets the "PIPE"
        ' replacement.
        SW.Write("!!Chart_Text!!" & Chart.Text.Enabled & "||" & Chart.Text.Options.Encoding.EncodingName & "||" & Chart.Text.Options.QuoteStringsWithSeparators & "||" & Chart.Text.Options.Separator.Replace("|", "PIPE") & "||" & Chart.Text.Options.TextExportMode & vbCrLf)

        ' Chart_XLS has 17 fields. IgnoreErrors is at index 5.
        SW.Write("!!Chart_XLS!!" & Chart.XLS.Enabled & "||" & Chart.XLS.Options.ExportHyperlinks & "||" & Chart.XLS.Options.ExportMode & "||" & Chart.XLS.Options.FitToPrintedPageHeight & "||" & Chart.XLS.Options.FitToPrintedPageWidth & "||" & Chart.XLS.Options.IgnoreErrors & "||" & Chart.XLS.Options.PageRange & "||" & Chart.XLS.Options.RasterizationResolution & "||" & Chart.XLS.Options.RasterizeImages & "||" & Chart.XLS.Options.RawDataMode & "||" & Chart.XLS.Options.RightToLeftDocument & "||" & Chart.XLS.Options.SheetName & "||" & Chart.XLS.Options.ShowGridLines & "||" & Chart.XLS.Options.Suppress256ColumnsWarning & "||" & Chart.XLS.Options.Suppress65536RowsWarning & "||" & Chart.XLS.Options.TextExportMode & "||" & Chart.XLS.Options.WorkbookColorPaletteCompliance & vbCrLf)
        SW.Write("!!Chart_XLS_Document!!" & Chart.XLS.Options.DocumentOptions.Application & "||" & Chart.XLS.Options.DocumentOptions.Author & "||" & Chart.XLS.Options.DocumentOptions.Category & "||" & Chart.XLS.Options.DocumentOptions.Comments & "||" & Chart.XLS.Options.DocumentOptions.Company & "||" & Chart.XLS.Options.DocumentOptions.Subject & "||" & Chart.XLS.Options.DocumentOptions.Tags & "||" & Chart.XLS.Options.DocumentOptions.Title & vbCrLf)
        ' Chart_XLS_Encryption has two fields, password text first and Type second.
        SW.Write("!!Chart_XLS_Encryption!!" & AES.AES_Encrypt(Chart.XLS.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Chart.XLS.Options.EncryptionOptions.Type & vbCrLf)

        ' Chart_XLSX keeps the 43-field order. ShowGridLines is at index 32.
        SW.Write("!!Chart_XLSX!!" & Chart.XLSX.Enabled & "||" & Chart.XLSX.Options.AllowBandHeaderCellMerge & "||" & Chart.XLSX.Options.AllowCellMerge & "||" & Chart.XLSX.Options.AllowCombinedBandAndColumnHeaderCellMerge & "||" & Chart.XLSX.Options.AllowConditionalFormatting & "||" & Chart.XLSX.Options.AllowFixedColumnHeaderPanel & "||" & Chart.XLSX.Options.AllowFixedColumns & "||" & Chart.XLSX.Options.AllowGrouping & "||" & Chart.XLSX.Options.AllowHyperLinks & "||" & Chart.XLSX.Options.AllowLookupValues & "||" & Chart.XLSX.Options.AllowSortingAndFiltering & "||" & Chart.XLSX.Options.AllowSparklines & "||" & Chart.XLSX.Options.ApplyFormattingToEntireColumn & "||" & Chart.XLSX.Options.AutoCalcConditionalFormattingIconSetMinValue & "||" & Chart.XLSX.Options.BandedLayoutMode & "||" & Chart.XLSX.Options.CalcTotalSummaryOnCompositeRange & "||" & Chart.XLSX.Options.ExportHyperlinks & "||" & Chart.XLSX.Options.ExportMode & "||" & Chart.XLSX.Options.ExportType & "||" & Chart.XLSX.Options.FitToPrintedPageHeight & "||" & Chart.XLSX.Options.FitToPrintedPageWidth & "||" & Chart.XLSX.Options.GroupState & "||" & Chart.XLSX.Options.IgnoreErrors & "||" & Chart.XLSX.Options.LayoutMode & "||" & Chart.XLSX.Options.PageRange & "||" & Chart.XLSX.Options.RasterizationResolution & "||" & Chart.XLSX.Options.RasterizeImages & "||" & Chart.XLSX.Options.RawDataMode & "||" & Chart.XLSX.Options.RightToLeftDocument & "||" & Chart.XLSX.Options.SheetName & "||" & Chart.XLSX.Options.ShowBandHeaders & "||" & Chart.XLSX.Options.ShowColumnHeaders & "||" & Chart.XLSX.Options.ShowGridLines & "||" & Chart.XLSX.Options.ShowGroupSummaries & "||" & Chart.XLSX.Options.ShowPageTitle & "||" & Chart.XLSX.Options.ShowTotalSummaries & "||" & Chart.XLSX.Options.SummaryCountBlankCells & "||" & Chart.XLSX.Options.SuppressEmptyStrings & "||" & Chart.XLSX.Options.SuppressHyperlinkMaxCountWarning & "||" & Chart.XLSX.Options.SuppressMaxColumnsWarning & "||" & Chart.XLSX.Options.SuppressMaxRowsWarning & "||" & Chart.XLSX.Options.TextExportMode & "||" & Chart.XLSX.Options.UnboundExpressionExportMode & vbCrLf)
        ' The Chart XLSX document line has 8 fields in the same order as every other spreadsheet
        ' document line.
        SW.Write("!!Chart_XLSX_Document!!" & Chart.XLSX.Options.DocumentOptions.Application & "||" & Chart.XLSX.Options.DocumentOptions.Author & "||" & Chart.XLSX.Options.DocumentOptions.Category & "||" & Chart.XLSX.Options.DocumentOptions.Comments & "||" & Chart.XLSX.Options.DocumentOptions.Company & "||" & Chart.XLSX.Options.DocumentOptions.Subject & "||" & Chart.XLSX.Options.DocumentOptions.Tags & "||" & Chart.XLSX.Options.DocumentOptions.Title & vbCrLf)
        ' Chart_XLSX_Encryption is the last settings line. Only the end marker follows it.
        SW.Write("!!Chart_XLSX_Encryption!!" & AES.AES_Encrypt(Chart.XLSX.Options.EncryptionOptions.Password, Environment.MachineName, True) & "||" & Chart.XLSX.Options.EncryptionOptions.Type & vbCrLf)

        ' Closes the block opened by the start marker. Anything written after this line belongs
        ' outside the job.
        SW.Write("!!EndSchedulerExecution!!" & vbCrLf)

        Finally
        ' Close flushes the writer's buffer and releases the file. Until it runs, some of the
        ' lines may still be held only in memory.
        SW.Close()
        End Try
    End Sub

#End Region

End Class
