Option Compare Text

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Unicode

Partial Public Class SchedulerExecution

#Region "Load"


    ''' <summary>
    ''' Fills the job from saved lines shaped "&lt;anything&gt;!!Key!!Value"; only Parameter lines
    ''' use fields past the value. The first field is never read. Keys match case-insensitively
    ''' because of Option Compare Text, so "enabled" hits the Enabled branch. A key with no branch
    ''' is skipped without error. A key absent from the file leaves its member as it was before
    ''' Load.
    ''' </summary>
    Public Sub Load(ByVal Lines As List(Of String), ByVal V As Version)

        ' The version always comes from the caller. Setting it before the loop makes it hold even
        ' when the file has no Version line.
        m_Version = V

        For Each SchedulerExecutionLine As String In Lines

            ' A value that itself contains "!!" is cut there; for single-value keys the rest lands
            ' in fields that are never read.
            Dim values() As String = Split(SchedulerExecutionLine, "!!")
            ' A line without "!!", including a blank line, splits into a one-element array, so
            ' this index throws and stops the whole load.
            Dim item As String = values(1)

            If item = "Enabled" Then

                ' Values are assigned as read. Where a member is not a String, the text is
                ' converted implicitly, and text that does not convert (say "yes" for a Boolean)
                ' throws.
                _Enabled = values(2)

            ElseIf item = "Version" Then

                ' The saved Version text is ignored here and replaced by the caller's value.
                m_Version = V

            ElseIf item = "View" Then

                m_View = values(2)

            ElseIf item = "JobName" Then

                m_JobName = values(2)

            ElseIf item = "NoDataNoExport" Then

                m_NoDataNoExport = values(2)

            ElseIf item = "SeparateSession" Then

                _SeparateSession = values(2)

            ElseIf item = "ConnectionProfileName" Then

                _ConnectionProfileName = values(2)

            ElseIf item = "EmailAttachments" Then

                m_EmailAttachments = values(2)

            ElseIf item = "IncludeInJobEmail" Then

                m_IncludeInJobEmail = values(2)

            ElseIf item = "EmbedFR" Then

                m_EmbedFR = values(2)

            ElseIf item = "EmailAttachmentsProfile" Then

                m_EmailAttachmentsProfile = values(2)

            ElseIf item = "AIAnalysis" Then

                m_AIAnalysis = values(2)

            ElseIf item = "EmailOnSuccess" Then

                m_EmailOnSuccess = values(2)

            ElseIf item = "SuccessEmailProfile" Then

                m_SuccessEmailProfile = values(2)

            ElseIf item = "EmailOnFailure" Then

                m_EmailOnFailure = values(2)

            ElseIf item = "FailureEmailProfile" Then

                m_FailureEmailProfile = values(2)

            ElseIf item = "AttachFile" Then

                m_AttachFile = values(2)

            ElseIf item = "MailTo" Then

                ' The file keys are MailTo and MailCC even though the members are m_EmailTo and
                ' m_EmailCC. The key text, not the member name, is what saved lines must contain.
                m_EmailTo = values(2)

            ElseIf item = "MailCC" Then

                m_EmailCC = values(2)

            ElseIf item = "MailSubject" Then

                m_MailSubject = values(2)

            ElseIf item = "MailBody" Then

                ' Multi-line text is saved on one line with "<br///>" in place of each line break,
                ' and this restores the breaks. Parameter fields use "<br/>" instead, so the two
                ' markers are not interchangeable.
                m_MailBody = values(2).Replace("<br///>", vbCrLf)

            ElseIf item = "EnableCommandPostProcess" Then

                m_EnableCommandPostProcess = values(2)

            ElseIf item = "EnablePowerShellPostProcess" Then

                m_EnablePowerShellPostProcess = values(2)

            ElseIf item = "CommandText" Then

                m_CommandText = values(2).Replace("<br///>", vbCrLf)

            ElseIf item = "PowerShellText" Then

                m_PowerShellText = values(2).Replace("<br///>", vbCrLf)

            ElseIf item = "Insights" Then

                m_Insights = values(2)

            ElseIf item = "InsightsDateLabel" Then

                _InsightsDateLabel = values(2)

            ElseIf item = "InsightsDataDuration" Then

                _InsightsDataDuration = values(2)

            ElseIf item = "InsightsDataLocation" Then

                _InsightsDataLocation = values(2)

            ElseIf item = "AnalysisBridgitSettings" Then

                ' Unlike the other keys, this one is assigned through the property rather than a
                ' backing field, so its setter runs during load.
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

                ' Parameter lines carry positional fields. Fields 2 to 12 are always read, so a
                ' Parameter line with fewer than 13 fields throws. Fields 31 to 35 are optional
                ' and fall back to False or an empty string. Fields 26 to 30 are not read here.
                Dim P As New ViewParameter With {.Name = values(2), .Type = values(3), .Dynamic = values(4), .DefaultValue = values(5), .QueryOverride_Enabled = If(values.Count > 31, values(31), False), .QueryOverride_Dynamic = If(values.Count > 32, values(32), False), .QueryOverride_Value = If(values.Count > 33, values(33).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverride = If(values.Count > 34, values(34).Replace("<br/>", vbCrLf), ""), .QueryOverride_ParameterOverrideValue = If(values.Count > 35, values(35).Replace("<br/>", vbCrLf), "")}

                ' The value list is comma-separated, each entry "value||description". For example,
                ' "1||Open,2||Closed" gives two entries, and "A,B" gives two entries with empty
                ' descriptions. An empty field still yields one entry with an empty value. A comma
                ' inside a value or description splits the entry, and anything after a second "||"
                ' is dropped.
                Dim Vals() As String = Split(values(6), ",")
                For x As Integer = 0 To Vals.Count - 1
                    Dim I() As String = Split(Vals(x), "||")
                    If I.Count > 1 Then
                        P.ValueList.Add(New ParameterValue With {.Value = I(0), .Description = I(1)})
                    Else
                        P.ValueList.Add(New ParameterValue With {.Value = Vals(x), .Description = ""})
                    End If
                Next

                P.DynamicQuery = values(7).Replace("<br/>", vbCrLf)

                P.DataType = values(8)
                P.ObjectIdentifier = values(9)
                P.Description = values(10)
                P.PromptPage = values(11)
                P.Order = values(12)
                ' Each group of optional fields sits inside the previous group's length check, so
                ' a group is never read unless every earlier check passed. Properties of groups
                ' not reached keep their defaults.
                If values.Count >= 14 Then
                    P.Enabled = values(13)
                    P.VariableFilter = values(14)
                    If values.Count >= 17 Then
                        P.AllowSuppressSQL = values(15)
                        P.SQLStatement = values(16)
                        P.SuppressValue = values(17)
                        If values.Count >= 19 Then
                            P.Required = values(18)
                            If values.Count >= 20 Then
                                P.EnabledByParameter = values(19)
                                P.ParameterValue = values(20)
                                If values.Count > 21 Then
                                    P.DialogType = values(21)
                                    P.Value = values(22)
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

                ' Load never clears m_Parameters. Parameters keep file order, and a repeated
                ' Parameter line or a second Load adds duplicates.
                m_Parameters.Add(P)

            ElseIf item = "CombinedExport_Enabled" Then

                ' Combined export settings set properties on the existing m_CombinedExport object
                ' rather than replacing it.
                m_CombinedExport.Enabled = values(2)

            ElseIf item = "CombinedExport_ShowGridLines" Then

                m_CombinedExport.ShowGridLines = values(2)

            ElseIf item = "CombinedExport_FileName" Then

                m_CombinedExport.FileName = values(2)

            ElseIf item = "CombinedExport_ExportLocation" Then

                m_CombinedExport.ExportLocation = values(2)

            ElseIf item = "CombinedExport_AddDateAfter" Then

                m_CombinedExport.AddDateAfter = values(2)

            ElseIf item = "CombinedExport_AddDateBefore" Then

                m_CombinedExport.AddDateBefore = values(2)

            ElseIf item = "CombinedExport_DateFormat" Then

                m_CombinedExport.DateFormat = values(2)

            ElseIf item = "CombinedExport_Details" Then

                m_CombinedExport.Details = values(2)

            ElseIf item = "CombinedExport_Summary" Then

                m_CombinedExport.Summary = values(2)

            ElseIf item = "CombinedExport_Pivot" Then

                m_CombinedExport.Pivot = values(2)

            ElseIf item = "CombinedExport_Chart" Then

                m_CombinedExport.Chart = values(2)

            ElseIf item = "CombinedExport_Order" Then

                ' The order is taken only when it has exactly four parts, e.g.
                ' "Details||Summary||Pivot||Chart". Any other count leaves the current Order
                ' unchanged. The parts are not checked against known names here.
                Dim values2() As String = Split(values(2), "||")
                If values2.Count = 4 Then
                    m_CombinedExport.Order = New List(Of String)
                    For i As Integer = 0 To values2.Count - 1
                        m_CombinedExport.Order.Add(values2(i))
                    Next
                End If

            ElseIf item = "FinishedReport_Enabled" Then

                m_FinishedReport.Enabled = values(2)

            ElseIf item = "FinishedReport_FileName" Then

                m_FinishedReport.FileName = values(2)

            ElseIf item = "FinishedReport_ExportLocation" Then

                m_FinishedReport.ExportLocation = values(2)

            ElseIf item = "FinishedReport_AddDateAfter" Then

                m_FinishedReport.AddDateAfter = values(2)

            ElseIf item = "FinishedReport_AddDateBefore" Then

                m_FinishedReport.AddDateBefore = values(2)

            ElseIf item = "FinishedReport_DateValue" Then

                m_FinishedReport.DateValue = values(2)

            ElseIf item = "FinishedReport_DateFormat" Then

                m_FinishedReport.DateFormat = values(2)

            ElseIf item = "FinishedReport_CSV" Then

                ' Each format line assigns whatever the matching Read function returns, replacing
                ' the member's previous object.
                m_FinishedReport.CSV = ReadCSV(values(2))

            ElseIf item = "FinishedReport_DOCX" Then

                m_FinishedReport.DOCX = ReadDOCX(values(2))

            ElseIf item = "FinishedReport_DOCX_Document" Then

                ' The _Document, _PasswordSecurity, _PasswordSecurityPermissions and _Encryption
                ' lines update the object already held in the matching format member. They depend
                ' on the format line (here FinishedReport_DOCX) coming earlier in the file. If it
                ' comes later, the member is reassigned from ReadDOCX after these lines have run.
                ReadDOCXDocument(m_FinishedReport.DOCX, values(2))

            ElseIf item = "FinishedReport_HTML" Then

                m_FinishedReport.HTML = ReadHTML(values(2))

            ElseIf item = "FinishedReport_Image" Then

                m_FinishedReport.Image = ReadImage(values(2))

            ElseIf item = "FinishedReport_MHT" Then

                m_FinishedReport.MHT = ReadMHT(values(2))

            ElseIf item = "FinishedReport_PDF" Then

                m_FinishedReport.PDF = ReadPDF(values(2))

            ElseIf item = "FinishedReport_PDF_Document" Then

                ReadPDFDocument(m_FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_PDF_PasswordSecurity" Then

                ReadPDFEncryption(m_FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(m_FinishedReport.PDF, values(2))

            ElseIf item = "FinishedReport_RTF" Then

                m_FinishedReport.RTF = ReadRTF(values(2))

            ElseIf item = "FinishedReport_Text" Then

                m_FinishedReport.Text = ReadText(values(2))

            ElseIf item = "FinishedReport_XLS" Then

                m_FinishedReport.XLS = ReadXLS(values(2))

            ElseIf item = "FinishedReport_XLS_Document" Then

                ReadXLSDocument(m_FinishedReport.XLS, values(2))

            ElseIf item = "FinishedReport_XLS_Encryption" Then

                ReadXLSEncryption(m_FinishedReport.XLS, values(2))

            ElseIf item = "FinishedReport_XLSX" Then

                m_FinishedReport.XLSX = ReadXLSX(values(2))

            ElseIf item = "FinishedReport_XLSX_Document" Then

                ReadXLSXDocument(m_FinishedReport.XLSX, values(2))

            ElseIf item = "FinishedReport_XLSX_Encryption" Then

                ReadXLSXEncryption(m_FinishedReport.XLSX, values(2))

            ElseIf item = "FinishedReport_Printer" Then

                m_FinishedReport.Printer = values(2)

            ElseIf item = "FinishedReport_EnablePrint" Then

                m_FinishedReport.EnablePrint = values(2)

            ElseIf item = "Details_Enabled" Then

                m_Details.Enabled = values(2)

            ElseIf item = "Details_UsePreviewExport" Then

                m_Details.UsePreviewExport = values(2)

            ElseIf item = "Details_FileName" Then

                m_Details.FileName = values(2)

            ElseIf item = "Details_ExportLocation" Then

                m_Details.ExportLocation = values(2)

            ElseIf item = "Details_AddDateAfter" Then

                m_Details.AddDateAfter = values(2)

            ElseIf item = "Details_AddDateBefore" Then

                m_Details.AddDateBefore = values(2)

            ElseIf item = "Details_DateValue" Then

                m_Details.DateValue = values(2)

            ElseIf item = "Details_DateFormat" Then

                m_Details.DateFormat = values(2)

            ElseIf item = "Details_CSV" Then

                m_Details.CSV = ReadCSV(values(2))

            ElseIf item = "Details_DOCX" Then

                m_Details.DOCX = ReadDOCX(values(2))

            ElseIf item = "Details_DOCX_Document" Then

                ' Same ordering rule as the finished report: Details_DOCX must precede
                ' Details_DOCX_Document, and likewise for PDF, XLS and XLSX.
                ReadDOCXDocument(m_Details.DOCX, values(2))

            ElseIf item = "Details_HTML" Then

                m_Details.HTML = ReadHTML(values(2))

            ElseIf item = "Details_Image" Then

                m_Details.Image = ReadImage(values(2))

            ElseIf item = "Details_MHT" Then

                m_Details.MHT = ReadMHT(values(2))

            ElseIf item = "Details_PDF" Then

                m_Details.PDF = ReadPDF(values(2))

            ElseIf item = "Details_PDF_Document" Then

                ReadPDFDocument(m_Details.PDF, values(2))

            ElseIf item = "Details_PDF_PasswordSecurity" Then

                ReadPDFEncryption(m_Details.PDF, values(2))

            ElseIf item = "Details_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(m_Details.PDF, values(2))

            ElseIf item = "Details_RTF" Then

                m_Details.RTF = ReadRTF(values(2))

            ElseIf item = "Details_Text" Then

                m_Details.Text = ReadText(values(2))

            ElseIf item = "Details_XLS" Then

                m_Details.XLS = ReadXLS(values(2))

            ElseIf item = "Details_XLS_Document" Then

                ReadXLSDocument(m_Details.XLS, values(2))

            ElseIf item = "Details_XLS_Encryption" Then

                ReadXLSEncryption(m_Details.XLS, values(2))

            ElseIf item = "Details_XLSX" Then

                m_Details.XLSX = ReadXLSX(values(2))

            ElseIf item = "Details_XLSX_Document" Then

                ReadXLSXDocument(m_Details.XLSX, values(2))

            ElseIf item = "Details_XLSX_Encryption" Then

                ReadXLSXEncryption(m_Details.XLSX, values(2))

            ElseIf item = "Summary_Enabled" Then

                m_Summary.Enabled = values(2)

            ElseIf item = "Summary_UsePreviewExport" Then

                m_Summary.UsePreviewExport = values(2)

            ElseIf item = "Summary_FileName" Then

                m_Summary.FileName = values(2)

            ElseIf item = "Summary_ExportLocation" Then

                m_Summary.ExportLocation = values(2)

            ElseIf item = "Summary_AddDateAfter" Then

                m_Summary.AddDateAfter = values(2)

            ElseIf item = "Summary_AddDateBefore" Then

                m_Summary.AddDateBefore = values(2)

            ElseIf item = "Summary_DateValue" Then

                m_Summary.DateValue = values(2)

            ElseIf item = "Summary_DateFormat" Then

                m_Summary.DateFormat = values(2)

            ElseIf item = "Summary_CSV" Then

                m_Summary.CSV = ReadCSV(values(2))

            ElseIf item = "Summary_DOCX" Then

                m_Summary.DOCX = ReadDOCX(values(2))

            ElseIf item = "Summary_DOCX_Document" Then

                ' Summary_DOCX must precede Summary_DOCX_Document, and likewise for PDF, XLS and
                ' XLSX.
                ReadDOCXDocument(m_Summary.DOCX, values(2))

            ElseIf item = "Summary_HTML" Then

                m_Summary.HTML = ReadHTML(values(2))

            ElseIf item = "Summary_Image" Then

                m_Summary.Image = ReadImage(values(2))

            ElseIf item = "Summary_MHT" Then

                m_Summary.MHT = ReadMHT(values(2))

            ElseIf item = "Summary_PDF" Then

                m_Summary.PDF = ReadPDF(values(2))

            ElseIf item = "Summary_PDF_Document" Then

                ReadPDFDocument(m_Summary.PDF, values(2))

            ElseIf item = "Summary_PDF_PasswordSecurity" Then

                ReadPDFEncryption(m_Summary.PDF, values(2))

            ElseIf item = "Summary_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(m_Summary.PDF, values(2))

            ElseIf item = "Summary_RTF" Then

                m_Summary.RTF = ReadRTF(values(2))

            ElseIf item = "Summary_Text" Then

                m_Summary.Text = ReadText(values(2))

            ElseIf item = "Summary_XLS" Then

                m_Summary.XLS = ReadXLS(values(2))

            ElseIf item = "Summary_XLS_Document" Then

                ReadXLSDocument(m_Summary.XLS, values(2))

            ElseIf item = "Summary_XLS_Encryption" Then

                ReadXLSEncryption(m_Summary.XLS, values(2))

            ElseIf item = "Summary_XLSX" Then

                m_Summary.XLSX = ReadXLSX(values(2))

            ElseIf item = "Summary_XLSX_Document" Then

                ReadXLSXDocument(m_Summary.XLSX, values(2))

            ElseIf item = "Summary_XLSX_Encryption" Then

                ReadXLSXEncryption(m_Summary.XLSX, values(2))

            ElseIf item = "Pivot_Enabled" Then

                m_Pivot.Enabled = values(2)

            ElseIf item = "Pivot_UsePreviewExport" Then

                m_Pivot.UsePreviewExport = values(2)

            ElseIf item = "Pivot_FileName" Then

                m_Pivot.FileName = values(2)

            ElseIf item = "Pivot_ExportLocation" Then

                m_Pivot.ExportLocation = values(2)

            ElseIf item = "Pivot_AddDateAfter" Then

                m_Pivot.AddDateAfter = values(2)

            ElseIf item = "Pivot_AddDateBefore" Then

                m_Pivot.AddDateBefore = values(2)

            ElseIf item = "Pivot_DateValue" Then

                m_Pivot.DateValue = values(2)

            ElseIf item = "Pivot_DateFormat" Then

                m_Pivot.DateFormat = values(2)

            ElseIf item = "Pivot_CSV" Then

                m_Pivot.CSV = ReadCSV(values(2))

            ElseIf item = "Pivot_DOCX" Then

                m_Pivot.DOCX = ReadDOCX(values(2))

            ElseIf item = "Pivot_DOCX_Document" Then

                ' Pivot_DOCX must precede Pivot_DOCX_Document, and likewise for PDF, XLS and XLSX.
                ReadDOCXDocument(m_Pivot.DOCX, values(2))

            ElseIf item = "Pivot_HTML" Then

                m_Pivot.HTML = ReadHTML(values(2))

            ElseIf item = "Pivot_Image" Then

                m_Pivot.Image = ReadImage(values(2))

            ElseIf item = "Pivot_MHT" Then

                m_Pivot.MHT = ReadMHT(values(2))

            ElseIf item = "Pivot_PDF" Then

                m_Pivot.PDF = ReadPDF(values(2))

            ElseIf item = "Pivot_PDF_Document" Then

                ReadPDFDocument(m_Pivot.PDF, values(2))

            ElseIf item = "Pivot_PDF_PasswordSecurity" Then

                ReadPDFEncryption(m_Pivot.PDF, values(2))

            ElseIf item = "Pivot_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(m_Pivot.PDF, values(2))

            ElseIf item = "Pivot_RTF" Then

                m_Pivot.RTF = ReadRTF(values(2))

            ElseIf item = "Pivot_Text" Then

                m_Pivot.Text = ReadText(values(2))

            ElseIf item = "Pivot_XLS" Then

                m_Pivot.XLS = ReadXLS(values(2))

            ElseIf item = "Pivot_XLS_Document" Then

                ReadXLSDocument(m_Pivot.XLS, values(2))

            ElseIf item = "Pivot_XLS_Encryption" Then

                ReadXLSEncryption(m_Pivot.XLS, values(2))

            ElseIf item = "Pivot_XLSX" Then

                m_Pivot.XLSX = ReadXLSX(values(2))

            ElseIf item = "Pivot_XLSX_Document" Then

                ReadXLSXDocument(m_Pivot.XLSX, values(2))

            ElseIf item = "Pivot_XLSX_Encryption" Then

                ReadXLSXEncryption(m_Pivot.XLSX, values(2))

            ElseIf item = "Chart_Enabled" Then

                m_Chart.Enabled = values(2)

            ElseIf item = "Chart_FileName" Then

                m_Chart.FileName = values(2)

            ElseIf item = "Chart_ExportLocation" Then

                m_Chart.ExportLocation = values(2)

            ElseIf item = "Chart_AddDateAfter" Then

                m_Chart.AddDateAfter = values(2)

            ElseIf item = "Chart_AddDateBefore" Then

                m_Chart.AddDateBefore = values(2)

            ElseIf item = "Chart_DateValue" Then

                m_Chart.DateValue = values(2)

            ElseIf item = "Chart_DateFormat" Then

                m_Chart.DateFormat = values(2)

            ElseIf item = "Chart_CSV" Then

                m_Chart.CSV = ReadCSV(values(2))

            ElseIf item = "Chart_DOCX" Then

                m_Chart.DOCX = ReadDOCX(values(2))

            ElseIf item = "Chart_DOCX_Document" Then

                ' Chart_DOCX must precede Chart_DOCX_Document, and likewise for PDF, XLS and XLSX.
                ReadDOCXDocument(m_Chart.DOCX, values(2))

            ElseIf item = "Chart_HTML" Then

                m_Chart.HTML = ReadHTML(values(2))

            ElseIf item = "Chart_Image" Then

                m_Chart.Image = ReadImage(values(2))

            ElseIf item = "Chart_MHT" Then

                m_Chart.MHT = ReadMHT(values(2))

            ElseIf item = "Chart_PDF" Then

                m_Chart.PDF = ReadPDF(values(2))

            ElseIf item = "Chart_PDF_Document" Then

                ReadPDFDocument(m_Chart.PDF, values(2))

            ElseIf item = "Chart_PDF_PasswordSecurity" Then

                ReadPDFEncryption(m_Chart.PDF, values(2))

            ElseIf item = "Chart_PDF_PasswordSecurityPermissions" Then

                ReadPDFPasswordSecurityPermissions(m_Chart.PDF, values(2))

            ElseIf item = "Chart_RTF" Then

                m_Chart.RTF = ReadRTF(values(2))

            ElseIf item = "Chart_Text" Then

                m_Chart.Text = ReadText(values(2))

            ElseIf item = "Chart_XLS" Then

                m_Chart.XLS = ReadXLS(values(2))

            ElseIf item = "Chart_XLS_Document" Then

                ReadXLSDocument(m_Chart.XLS, values(2))

            ElseIf item = "Chart_XLS_Encryption" Then

                ReadXLSEncryption(m_Chart.XLS, values(2))

            ElseIf item = "Chart_XLSX" Then

                m_Chart.XLSX = ReadXLSX(values(2))

            ElseIf item = "Chart_XLSX_Document" Then

                ReadXLSXDocument(m_Chart.XLSX, values(2))

            ElseIf item = "Chart_XLSX_Encryption" Then

                ReadXLSXEncryption(m_Chart.XLSX, values(2))

            End If

        Next

    End Sub


#End Region


End Class
