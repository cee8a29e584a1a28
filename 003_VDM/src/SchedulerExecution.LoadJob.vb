' Fills this SchedulerExecution from the text lines of a saved job. Each line is split on "!!":
' the second field names the setting, the third and later fields hold its value, and the first
' field is never read. One If/ElseIf chain sends each key to a plain member, to the Parameters
' list, or to a section object: CombinedExport, FinishedReport, Details, Summary, Pivot or Chart.
' Option Compare Text makes the key comparisons case-insensitive. The section objects must already
' exist, because their keys only set members on them.
Option Compare Text

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Unicode

Partial Public Class SchedulerExecution

#Region "Load"


    ''' <summary>
    ''' Applies the lines in list order, so a later line with the same scalar key overwrites an
    ''' earlier one. A key that matches no branch is skipped without error. There is no error
    ''' handling here, so an exception stops the load and leaves every setting applied before it in
    ''' place.
    ''' </summary>
    Public Sub Load(ByVal Lines As List(Of String), ByVal V As Version)

        ' Version is set from the argument before the loop, so it holds even when the lines
        ' contain no Version key.
        Version = V

        ' Each line must contain at least one "!!", or reading values(1) raises
        ' IndexOutOfRangeException. Nearly every branch also reads values(2), so a recognised key
        ' with no value field fails the same way.
        For Each SchedulerExecutionLine As String In Lines

            ' A value that itself contains "!!" is cut there; for single-value keys the rest lands
            ' in fields that are never read. The mail subject and body are joined back whole.
            Dim values() As String = Split(SchedulerExecutionLine, "!!")
            Dim item As String = values(1)

            ' The branches are tested top to bottom and the first match wins. Under Option Compare
            ' Text, "enabled" or "ENABLED" in a file reaches this branch too.
            If item = "Enabled" Then

                _Enabled = values(2)

            ElseIf item = "Version" Then

                ' The value saved in the line is ignored. The Version argument is stored again, so
                ' the saved version never overrides the caller's.
                Version = V

            ElseIf item = "View" Then

                ' View, JobName and the flags below take values(2) as text and let Visual Basic
                ' convert it to whatever type each member has.
                View = values(2)

            ElseIf item = "JobName" Then

                JobName = values(2)

            ElseIf item = "NoDataNoExport" Then

                NoDataNoExport = values(2)

            ElseIf item = "SeparateSession" Then

                _SeparateSession = values(2)

            ElseIf item = "ConnectionProfileName" Then

                _ConnectionProfileName = values(2)

            ElseIf item = "EmailAttachments" Then

                EmailAttachments = values(2)

            ElseIf item = "IncludeInJobEmail" Then

                IncludeInJobEmail = values(2)

            ElseIf item = "EmbedFR" Then

                EmbedFR = values(2)

            ElseIf item = "EmailAttachmentsProfile" Then

                EmailAttachmentsProfile = values(2)

            ElseIf item = "AIAnalysis" Then

                AIAnalysis = values(2)

            ElseIf item = "EmailOnSuccess" Then

                EmailOnSuccess = values(2)

            ElseIf item = "SuccessEmailProfile" Then

                SuccessEmailProfile = values(2)

            ElseIf item = "EmailOnFailure" Then

                EmailOnFailure = values(2)

            ElseIf item = "FailureEmailProfile" Then

                FailureEmailProfile = values(2)

            ElseIf item = "AttachFile" Then

                AttachFile = values(2)

            ElseIf item = "MailTo" Then

                ' The file keys are MailTo and MailCC even though the members are EmailTo and
                ' EmailCC. The key text, not the member name, is what saved lines must contain.
                EmailTo = values(2)

            ElseIf item = "MailCC" Then

                EmailCC = values(2)

            ElseIf item = "MailSubject" Then

                ' The count values.Length - 2 takes every field from index 2 to the end. For
                ' example, "x!!MailSubject!!Q1!!Q2" gives values of length 4, so the subject
                ' becomes "Q1!!Q2". A line ending right after the key gives a count of 0 and an
                ' empty subject, not an exception.
                MailSubject = String.Join("!!", values, 2, values.Length - 2)

            ElseIf item = "MailBody" Then

                ' The fields are joined first and "<br///>" is then turned into CRLF, so
                ' "Hi<br///>Bye" loads as two lines. This marker is different from the "<br/>"
                ' marker that Parameter lines use.
                MailBody = String.Join("!!", values, 2, values.Length - 2).Replace("<br///>", vbCrLf)

            ElseIf item = "EnableCommandPostProcess" Then

                EnableCommandPostProcess = values(2)

            ElseIf item = "EnablePowerShellPostProcess" Then

                EnablePowerShellPostProcess = values(2)

            ElseIf item = "CommandText" Then

                ' CommandText and PowerShellText use the same "<br///>" newline marker as
                ' MailBody, but they read only values(2) and are not rejoined.
                CommandText = values(2).Replace("<br///>", vbCrLf)

            ElseIf item = "PowerShellText" Then

                PowerShellText = values(2).Replace("<br///>", vbCrLf)

            ElseIf item = "Insights" Then

                Insights = values(2)

            ElseIf item = "InsightsDateLabel" Then

                _InsightsDateLabel = values(2)

            ElseIf item = "InsightsDataDuration" Then

                _InsightsDataDuration = values(2)

            ElseIf item = "InsightsDataLocation" Then

                _InsightsDataLocation = values(2)

            ElseIf item = "AnalysisBridgitSettings" Then

                ' The whole value field is handed to BridgeitSettings.FromJsonPart with the
                ' Analysis chat type. Its result replaces AnalysisBridgitSettings outright, so a
                ' repeated line keeps only the last one.
                AnalysisBridgitSettings = BridgeitSettings.FromJsonPart(values(2), BridgitChatType.Analysis)

            ElseIf item = "DataStorage" Then

                _DataStorage = values(2)

            ElseIf item = "DataWarehouseDetails" Then

                _DataWarehouseDetails = values(2)

            ElseIf item = "DataWarehouseDetailsAppend" Then

                _DataWarehouseDetailsAppend = values(2)

            ElseIf item = "DataWarehouseDetailsConnection" Then

                _DataWarehouseDetailsConnection = values(2)

            ElseIf item = "DataWarehouseDetailsTable" Then

                _DataWarehouseDetailsTable = values(2)

            ElseIf item = "DataWarehouseSummary" Then

                _DataWarehouseSummary = values(2)

            ElseIf item = "DataWarehouseSummaryAppend" Then

                _DataWarehouseSummaryAppend = values(2)

            ElseIf item = "DataWarehouseSummaryConnection" Then

                _DataWarehouseSummaryConnection = values(2)

            ElseIf item = "DataWarehouseSummaryTable" Then

                _DataWarehouseSummaryTable = values(2)

            ElseIf item = "Parameter" Then

                ' Parameter lines are positional. Fields 2 to 12 must be present, or a later index
                ' read throws. Fields 31 to 35 are read apart from the version ladder below and
                ' default to False or an empty string when the line is shorter. In the three
                ' override text fields, "<br/>" becomes CRLF.
                Dim P As New ViewParameter With {.Name = values(2), .Type = values(3), .Dynamic = values(4), .DefaultValue = values(5), .QueryOverride_Enabled = If(values.Count > 31, values(31), False), .QueryOverride_Dynamic = If(values.Count > 32, values(32), False), .QueryOverride_Value = If(values.Count > 33, values(33).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverride = If(values.Count > 34, values(34).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverrideValue = If(values.Count > 35, values(35).Replace("<br/>", vbCrLf), "")}

                ' Field 6 holds the value list, with items separated by commas. A value or
                ' description that itself contains a comma is split into separate items.
                Dim Vals() As String = Split(values(6), ",")
                For x As Integer = 0 To Vals.Count - 1
                    ' An item with "||" becomes a value and a description. For example, "1||One"
                    ' loads as Value "1" and Description "One", while a plain "2" gets an empty
                    ' description. Any parts after the second "||" are dropped.
                    Dim I() As String = Split(Vals(x), "||")
                    If I.Count > 1 Then
                        P.ValueList.Add(New ParameterValue With {.Value = I(0), .Description = I(1)})
                    Else
                        P.ValueList.Add(New ParameterValue With {.Value = Vals(x), .Description = ""})
                    End If
                Next

                ' Field 7 is the dynamic query, with "<br/>" as its newline marker.
                P.DynamicQuery = values(7).Replace("<br/>", vbCrLf)

                P.DataType = values(8)
                P.ObjectIdentifier = values(9)
                P.Description = values(10)
                P.PromptPage = values(11)
                P.Order = values(12)
                ' Each step of this ladder runs only when the line has enough fields, so older,
                ' shorter lines still load. For example, a 20-field line sets Enabled through
                ' EnabledByParameter but leaves ParameterValue, DialogType, Value and the date and
                ' time settings untouched.
                If values.Count >= 14 Then
                    P.Enabled = values(13)
                    If values.Count >= 15 Then P.VariableFilter = values(14)
                    ' AllowSuppressSQL and SQLStatement are read only as a pair. A line of exactly
                    ' 16 fields therefore ignores field 15.
                    If values.Count >= 17 Then
                        P.AllowSuppressSQL = values(15)
                        P.SQLStatement = values(16)
                        If values.Count >= 18 Then P.SuppressValue = values(17)
                        If values.Count >= 19 Then
                            P.Required = values(18)
                            If values.Count >= 20 Then
                                P.EnabledByParameter = values(19)
                                If values.Count >= 21 Then P.ParameterValue = values(20)
                                ' "> 21" is the same test as ">= 22", which makes field 21,
                                ' DialogType, available.
                                If values.Count > 21 Then
                                    P.DialogType = values(21)
                                    If values.Count > 22 Then P.Value = values(22)
                                    ' The three date and time fields load together only when there
                                    ' are at least 26 fields. A line of 24 or 25 fields skips
                                    ' fields 23 and 24.
                                    If values.Count >= 26 Then
                                        P.DateTimePickerType = values(23)
                                        P.DateFormat = values(24)
                                        P.TimeFormat = values(25)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Load never clears Parameters. Parameters keep file order, and a repeated
                ' Parameter line or a second Load adds duplicates.
                Parameters.Add(P)

            ElseIf item = "CombinedExport_Enabled" Then

                ' Combined export settings set properties on the existing CombinedExport object
                ' rather than replacing it.
                CombinedExport.Enabled = values(2)

            ElseIf item = "CombinedExport_ShowGridLines" Then

                CombinedExport.ShowGridLines = values(2)

            ElseIf item = "CombinedExport_FileName" Then

                CombinedExport.FileName = values(2)

            ElseIf item = "CombinedExport_ExportLocation" Then

                CombinedExport.ExportLocation = values(2)

            ElseIf item = "CombinedExport_AddDateAfter" Then

                CombinedExport.AddDateAfter = values(2)

            ElseIf item = "CombinedExport_AddDateBefore" Then

                CombinedExport.AddDateBefore = values(2)

            ElseIf item = "CombinedExport_DateFormat" Then

                CombinedExport.DateFormat = values(2)

            ElseIf item = "CombinedExport_Details" Then

                CombinedExport.Details = values(2)

            ElseIf item = "CombinedExport_Summary" Then

                CombinedExport.Summary = values(2)

            ElseIf item = "CombinedExport_Pivot" Then

                CombinedExport.Pivot = values(2)

            ElseIf item = "CombinedExport_Chart" Then

                CombinedExport.Chart = values(2)

            ElseIf item = "CombinedExport_Order" Then

                ' The order is stored as one field, joined by "||". For example,
                ' "Details||Summary||Pivot||Chart" gives four parts, and the list is rebuilt in
                ' that sequence.
                Dim orderParts() As String = Split(values(2), "||")
                ' Any count other than four leaves the current Order unchanged, so a malformed
                ' value keeps the earlier order.
                If orderParts.Count = 4 Then
                    ' A new list is built, not appended to, so a repeated Order line replaces the
                    ' earlier order.
                    CombinedExport.Order = New List(Of String)
                    For i As Integer = 0 To orderParts.Count - 1
                        CombinedExport.Order.Add(orderParts(i))
                    Next
                End If

            ElseIf item = "FinishedReport_Enabled" Then

                ' FinishedReport, Details, Summary, Pivot and Chart all use one set of format
                ' keys: CSV, DOCX, HTML, Image, MHT, PDF, RTF, Text, XLS and XLSX.
                FinishedReport.Enabled = values(2)

            ElseIf item = "FinishedReport_FileName" Then

                FinishedReport.FileName = values(2)

            ElseIf item = "FinishedReport_ExportLocation" Then

                FinishedReport.ExportLocation = values(2)

            ElseIf item = "FinishedReport_AddDateAfter" Then

                FinishedReport.AddDateAfter = values(2)

            ElseIf item = "FinishedReport_AddDateBefore" Then

                FinishedReport.AddDateBefore = values(2)

            ElseIf item = "FinishedReport_DateValue" Then

                FinishedReport.DateValue = values(2)

            ElseIf item = "FinishedReport_DateFormat" Then

                FinishedReport.DateFormat = values(2)

            ElseIf item = "FinishedReport_CSV" Then

                ' The plain format keys assign the member from the matching Read helper. The
                ' _Document, _PasswordSecurity and _Encryption keys pass the object the member
                ' holds at that moment, so a base line read after them assigns the member again.
                FinishedReport.CSV = ReadCSV(values(2))

            ElseIf item = "FinishedReport_DOCX" Then

                FinishedReport.DOCX = ReadDOCX(values(2))

            ElseIf item = "FinishedReport_DOCX_Document" Then

                ' ReadDOCXDocument gets the current FinishedReport.DOCX and no result is assigned
                ' here, so a saved file should have the FinishedReport_DOCX line before this one.
                ReadDOCXDocument(FinishedReport.DOCX, values(2))

            ElseIf item = "FinishedReport_HTML" Then

                FinishedReport.HTML = ReadHTML(values(2))

            ElseIf item = "FinishedReport_Image" Then

                FinishedReport.Image = ReadImage(values(2))

            ElseIf item = "FinishedReport_MHT" Then

                FinishedReport.MHT = ReadMHT(values(2))

            ElseIf item = "FinishedReport_PDF" Then

                FinishedReport.PDF = ReadPDF(values(2))

            ElseIf item = "FinishedReport_PDF_Document" Then

                ReadPDFDocument(FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_PDF_PasswordSecurity" Then

                ' This key reads PasswordSecurity but calls ReadPDFEncryption. The key text must
                ' stay exactly as saved files contain it.
                ReadPDFEncryption(FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_RTF" Then

                FinishedReport.RTF = ReadRTF(values(2))

            ElseIf item = "FinishedReport_Text" Then

                FinishedReport.Text = ReadText(values(2))

            ElseIf item = "FinishedReport_XLS" Then

                FinishedReport.XLS = ReadXLS(values(2))

            ElseIf item = "FinishedReport_XLS_Document" Then

                ReadXLSDocument(FinishedReport.XLS, values(2))

            ElseIf item = "FinishedReport_XLS_Encryption" Then

                ReadXLSEncryption(FinishedReport.XLS, values(2))

            ElseIf item = "FinishedReport_XLSX" Then

                FinishedReport.XLSX = ReadXLSX(values(2))

            ElseIf item = "FinishedReport_XLSX_Document" Then

                ReadXLSXDocument(FinishedReport.XLSX, values(2))

            ElseIf item = "FinishedReport_XLSX_Encryption" Then

                ReadXLSXEncryption(FinishedReport.XLSX, values(2))

            ElseIf item = "FinishedReport_Printer" Then

                ' Printer and EnablePrint exist only as FinishedReport keys. The other sections
                ' have no such branches, so those keys under another prefix are skipped.
                FinishedReport.Printer = values(2)

            ElseIf item = "FinishedReport_EnablePrint" Then

                FinishedReport.EnablePrint = values(2)

            ElseIf item = "Details_Enabled" Then

                ' Details, Summary and Pivot have UsePreviewExport keys, but FinishedReport and
                ' Chart do not. CombinedExport has no DateValue key.
                Details.Enabled = values(2)

            ElseIf item = "Details_UsePreviewExport" Then

                Details.UsePreviewExport = values(2)

            ElseIf item = "Details_FileName" Then

                Details.FileName = values(2)

            ElseIf item = "Details_ExportLocation" Then

                Details.ExportLocation = values(2)

            ElseIf item = "Details_AddDateAfter" Then

                Details.AddDateAfter = values(2)

            ElseIf item = "Details_AddDateBefore" Then

                Details.AddDateBefore = values(2)

            ElseIf item = "Details_DateValue" Then

                Details.DateValue = values(2)

            ElseIf item = "Details_DateFormat" Then

                Details.DateFormat = values(2)

            ElseIf item = "Details_CSV" Then

                Details.CSV = ReadCSV(values(2))

            ElseIf item = "Details_DOCX" Then

                Details.DOCX = ReadDOCX(values(2))

            ElseIf item = "Details_DOCX_Document" Then

                ReadDOCXDocument(Details.DOCX, values(2))

            ElseIf item = "Details_HTML" Then

                Details.HTML = ReadHTML(values(2))

            ElseIf item = "Details_Image" Then

                Details.Image = ReadImage(values(2))

            ElseIf item = "Details_MHT" Then

                Details.MHT = ReadMHT(values(2))

            ElseIf item = "Details_PDF" Then

                Details.PDF = ReadPDF(values(2))

            ElseIf item = "Details_PDF_Document" Then

                ' Like the FinishedReport sub-keys, this adjusts the Details.PDF object already
                ' loaded, so Details_PDF must come first.
                ReadPDFDocument(Details.PDF, values(2))

            ElseIf item = "Details_PDF_PasswordSecurity" Then

                ReadPDFEncryption(Details.PDF, values(2))

            ElseIf item = "Details_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(Details.PDF, values(2))

            ElseIf item = "Details_RTF" Then

                Details.RTF = ReadRTF(values(2))

            ElseIf item = "Details_Text" Then

                Details.Text = ReadText(values(2))

            ElseIf item = "Details_XLS" Then

                Details.XLS = ReadXLS(values(2))

            ElseIf item = "Details_XLS_Document" Then

                ReadXLSDocument(Details.XLS, values(2))

            ElseIf item = "Details_XLS_Encryption" Then

                ReadXLSEncryption(Details.XLS, values(2))

            ElseIf item = "Details_XLSX" Then

                Details.XLSX = ReadXLSX(values(2))

            ElseIf item = "Details_XLSX_Document" Then

                ReadXLSXDocument(Details.XLSX, values(2))

            ElseIf item = "Details_XLSX_Encryption" Then

                ReadXLSXEncryption(Details.XLSX, values(2))

            ElseIf item = "Summary_Enabled" Then

                ' The Summary branches follow the Details branches key for key. A key added to one
                ' section has to be added to the others by hand.
                Summary.Enabled = values(2)

            ElseIf item = "Summary_UsePreviewExport" Then

                Summary.UsePreviewExport = values(2)

            ElseIf item = "Summary_FileName" Then

                Summary.FileName = values(2)

            ElseIf item = "Summary_ExportLocation" Then

                Summary.ExportLocation = values(2)

            ElseIf item = "Summary_AddDateAfter" Then

                Summary.AddDateAfter = values(2)

            ElseIf item = "Summary_AddDateBefore" Then

                Summary.AddDateBefore = values(2)

            ElseIf item = "Summary_DateValue" Then

                Summary.DateValue = values(2)

            ElseIf item = "Summary_DateFormat" Then

                Summary.DateFormat = values(2)

            ElseIf item = "Summary_CSV" Then

                Summary.CSV = ReadCSV(values(2))

            ElseIf item = "Summary_DOCX" Then

                Summary.DOCX = ReadDOCX(values(2))

            ElseIf item = "Summary_DOCX_Document" Then

                ReadDOCXDocument(Summary.DOCX, values(2))

            ElseIf item = "Summary_HTML" Then

                Summary.HTML = ReadHTML(values(2))

            ElseIf item = "Summary_Image" Then

                Summary.Image = ReadImage(values(2))

            ElseIf item = "Summary_MHT" Then

                Summary.MHT = ReadMHT(values(2))

            ElseIf item = "Summary_PDF" Then

                Summary.PDF = ReadPDF(values(2))

            ElseIf item = "Summary_PDF_Document" Then

                ReadPDFDocument(Summary.PDF, values(2))

            ElseIf item = "Summary_PDF_PasswordSecurity" Then

                ReadPDFEncryption(Summary.PDF, values(2))

            ElseIf item = "Summary_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(Summary.PDF, values(2))

            ElseIf item = "Summary_RTF" Then

                Summary.RTF = ReadRTF(values(2))

            ElseIf item = "Summary_Text" Then

                Summary.Text = ReadText(values(2))

            ElseIf item = "Summary_XLS" Then

                Summary.XLS = ReadXLS(values(2))

            ElseIf item = "Summary_XLS_Document" Then

                ' ReadXLSDocument works on the current Summary.XLS, so it relies on an earlier
                ' Summary_XLS line.
                ReadXLSDocument(Summary.XLS, values(2))

            ElseIf item = "Summary_XLS_Encryption" Then

                ReadXLSEncryption(Summary.XLS, values(2))

            ElseIf item = "Summary_XLSX" Then

                Summary.XLSX = ReadXLSX(values(2))

            ElseIf item = "Summary_XLSX_Document" Then

                ReadXLSXDocument(Summary.XLSX, values(2))

            ElseIf item = "Summary_XLSX_Encryption" Then

                ReadXLSXEncryption(Summary.XLSX, values(2))

            ElseIf item = "Pivot_Enabled" Then

                ' Pivot reuses the same key set with the Pivot_ prefix.
                Pivot.Enabled = values(2)

            ElseIf item = "Pivot_UsePreviewExport" Then

                Pivot.UsePreviewExport = values(2)

            ElseIf item = "Pivot_FileName" Then

                Pivot.FileName = values(2)

            ElseIf item = "Pivot_ExportLocation" Then

                Pivot.ExportLocation = values(2)

            ElseIf item = "Pivot_AddDateAfter" Then

                Pivot.AddDateAfter = values(2)

            ElseIf item = "Pivot_AddDateBefore" Then

                Pivot.AddDateBefore = values(2)

            ElseIf item = "Pivot_DateValue" Then

                Pivot.DateValue = values(2)

            ElseIf item = "Pivot_DateFormat" Then

                Pivot.DateFormat = values(2)

            ElseIf item = "Pivot_CSV" Then

                Pivot.CSV = ReadCSV(values(2))

            ElseIf item = "Pivot_DOCX" Then

                Pivot.DOCX = ReadDOCX(values(2))

            ElseIf item = "Pivot_DOCX_Document" Then

                ReadDOCXDocument(Pivot.DOCX, values(2))

            ElseIf item = "Pivot_HTML" Then

                Pivot.HTML = ReadHTML(values(2))

            ElseIf item = "Pivot_Image" Then

                Pivot.Image = ReadImage(values(2))

            ElseIf item = "Pivot_MHT" Then

                Pivot.MHT = ReadMHT(values(2))

            ElseIf item = "Pivot_PDF" Then

                Pivot.PDF = ReadPDF(values(2))

            ElseIf item = "Pivot_PDF_Document" Then

                ReadPDFDocument(Pivot.PDF, values(2))

            ElseIf item = "Pivot_PDF_PasswordSecurity" Then

                ReadPDFEncryption(Pivot.PDF, values(2))

            ElseIf item = "Pivot_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(Pivot.PDF, values(2))

            ElseIf item = "Pivot_RTF" Then

                Pivot.RTF = ReadRTF(values(2))

            ElseIf item = "Pivot_Text" Then

                Pivot.Text = ReadText(values(2))

            ElseIf item = "Pivot_XLS" Then

                Pivot.XLS = ReadXLS(values(2))

            ElseIf item = "Pivot_XLS_Document" Then

                ReadXLSDocument(Pivot.XLS, values(2))

            ElseIf item = "Pivot_XLS_Encryption" Then

                ReadXLSEncryption(Pivot.XLS, values(2))

            ElseIf item = "Pivot_XLSX" Then

                Pivot.XLSX = ReadXLSX(values(2))

            ElseIf item = "Pivot_XLSX_Document" Then

                ReadXLSXDocument(Pivot.XLSX, values(2))

            ElseIf item = "Pivot_XLSX_Encryption" Then

                ReadXLSXEncryption(Pivot.XLSX, values(2))

            ElseIf item = "Chart_Enabled" Then

                ' Chart has no UsePreviewExport key. Its other keys match the sections above.
                Chart.Enabled = values(2)

            ElseIf item = "Chart_FileName" Then

                Chart.FileName = values(2)

            ElseIf item = "Chart_ExportLocation" Then

                Chart.ExportLocation = values(2)

            ElseIf item = "Chart_AddDateAfter" Then

                Chart.AddDateAfter = values(2)

            ElseIf item = "Chart_AddDateBefore" Then

                Chart.AddDateBefore = values(2)

            ElseIf item = "Chart_DateValue" Then

                Chart.DateValue = values(2)

            ElseIf item = "Chart_DateFormat" Then

                Chart.DateFormat = values(2)

            ElseIf item = "Chart_CSV" Then

                Chart.CSV = ReadCSV(values(2))

            ElseIf item = "Chart_DOCX" Then

                Chart.DOCX = ReadDOCX(values(2))

            ElseIf item = "Chart_DOCX_Document" Then

                ReadDOCXDocument(Chart.DOCX, values(2))

            ElseIf item = "Chart_HTML" Then

                Chart.HTML = ReadHTML(values(2))

            ElseIf item = "Chart_Image" Then

                Chart.Image = ReadImage(values(2))

            ElseIf item = "Chart_MHT" Then

                Chart.MHT = ReadMHT(values(2))

            ElseIf item = "Chart_PDF" Then

                Chart.PDF = ReadPDF(values(2))

            ElseIf item = "Chart_PDF_Document" Then

                ReadPDFDocument(Chart.PDF, values(2))

            ElseIf item = "Chart_PDF_PasswordSecurity" Then

                ReadPDFEncryption(Chart.PDF, values(2))

            ElseIf item = "Chart_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(Chart.PDF, values(2))

            ElseIf item = "Chart_RTF" Then

                Chart.RTF = ReadRTF(values(2))

            ElseIf item = "Chart_Text" Then

                Chart.Text = ReadText(values(2))

            ElseIf item = "Chart_XLS" Then

                Chart.XLS = ReadXLS(values(2))

            ElseIf item = "Chart_XLS_Document" Then

                ReadXLSDocument(Chart.XLS, values(2))

            ElseIf item = "Chart_XLS_Encryption" Then

                ReadXLSEncryption(Chart.XLS, values(2))

            ElseIf item = "Chart_XLSX" Then

                Chart.XLSX = ReadXLSX(values(2))

            ElseIf item = "Chart_XLSX_Document" Then

                ReadXLSXDocument(Chart.XLSX, values(2))

            ElseIf item = "Chart_XLSX_Encryption" Then

                ' This is the last branch. Any key left over after it, including one with a
                ' misspelt prefix, is skipped without notice.
                ReadXLSXEncryption(Chart.XLSX, values(2))

            End If

        Next

    End Sub


#End Region


End Class
